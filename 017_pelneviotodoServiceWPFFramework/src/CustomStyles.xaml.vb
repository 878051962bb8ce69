''' <summary>
''' Exposes one lazily created shared instance through Instance: the first read creates it, and
''' later reads return that same object.
''' </summary>
Public Class CustomStyles

    Private Shared _Instance As CustomStyles
    Public Shared ReadOnly Property Instance As CustomStyles
        Get
            If _Instance Is Nothing Then _Instance = New CustomStyles
            Return _Instance
        End Get
    End Property

End Class
