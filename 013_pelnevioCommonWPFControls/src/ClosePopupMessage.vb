''' <summary>
''' Message type with one lazily created shared instance, which is built on the first read of
''' Instance.
''' </summary>
Public Class ClosePopupMessage

    Private Shared _Instance As ClosePopupMessage
    Public Shared ReadOnly Property Instance As ClosePopupMessage
        Get
            If _Instance Is Nothing Then
                _Instance = New ClosePopupMessage
            End If
            Return _Instance
        End Get
    End Property

End Class
