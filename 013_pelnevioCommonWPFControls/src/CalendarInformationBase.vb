''' <summary>
''' Lets calendar objects form a parent chain that shares one date information provider. The getter
''' returns the provider set on this object if there is one, otherwise asks Parent, recursively. It
''' yields Nothing when neither this object nor any ancestor has a provider.
''' </summary>
Public MustInherit Class CalendarInformationBase

    Property Parent As CalendarInformationBase

    Private _DateInformationProvider As IDateInformationProvider

    Public Property DateInformationProvider As IDateInformationProvider
        Get
            If _DateInformationProvider Is Nothing Then
                If Parent Is Nothing Then
                    Return Nothing
                Else
                    Return Parent.DateInformationProvider
                End If
            Else
                Return _DateInformationProvider
            End If
        End Get
        Set(ByVal value As IDateInformationProvider)
            _DateInformationProvider = value
        End Set
    End Property

End Class
