''' <summary>
''' Holds proxy server and credentials; these auto-properties raise no change notifications.
''' </summary>
Public Class ProxySettingsViewModel
    Inherits GalaSoft.MvvmLight.ObservableObject

    Public Property ProxyServer As String
    Public Property Username As String
    Public Property Userpass As String

End Class
