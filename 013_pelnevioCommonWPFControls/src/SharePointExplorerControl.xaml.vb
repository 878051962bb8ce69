' Builds a SharepointProvider from three string dependency properties: the address, the user name
' and the password. All three share one change callback, which creates a provider once every one
' of them is non-empty and publishes it through the Provider property. LocalPath is only stored
' and triggers nothing. Errors while creating the provider are logged and swallowed, so setting a
' property never throws from here.
Imports System.Windows
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common.SharePoint

''' <summary>
''' Interaktionslogik für SharePointExplorerControl.xaml
''' </summary>
Public Class SharePointExplorerControl

    Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

#Region "dependency properties"
    ''' <summary>
    ''' The "" default keeps the callback's emptiness test false until a real value arrives; any
    ''' change to these three properties reruns TryCreateProvider.
    ''' </summary>
    Public Shared ReadOnly UriProperty =
        DependencyProperty.Register("Uri", GetType(String), GetType(SharePointExplorerControl), New PropertyMetadata("", AddressOf TryCreateProvider))

    Public Property Uri() As String
        Get
            Return CStr(GetValue(UriProperty))
        End Get
        Set(ByVal value As String)
            SetValue(UriProperty, value)
        End Set
    End Property

    Public Shared ReadOnly UserNameProperty =
        DependencyProperty.Register("UserName", GetType(String), GetType(SharePointExplorerControl), New PropertyMetadata("", AddressOf TryCreateProvider))

    Public Property UserName() As String
        Get
            Return CStr(GetValue(UserNameProperty))
        End Get
        Set(ByVal value As String)
            SetValue(UserNameProperty, value)
        End Set
    End Property

    Public Shared ReadOnly PasswordProperty =
        DependencyProperty.Register("Password", GetType(String), GetType(SharePointExplorerControl), New PropertyMetadata("", AddressOf TryCreateProvider))

    Public Property Password() As String
        Get
            Return CStr(GetValue(PasswordProperty))
        End Get
        Set(ByVal value As String)
            SetValue(PasswordProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' No callback is registered, so changing LocalPath has no effect here.
    ''' </summary>
    Public Shared ReadOnly LocalPathProperty =
        DependencyProperty.Register("LocalPath", GetType(String), GetType(SharePointExplorerControl), New PropertyMetadata(Nothing))

    Public Property LocalPath() As String
        Get
            Return CStr(GetValue(LocalPathProperty))
        End Get
        Set(ByVal value As String)
            SetValue(LocalPathProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ProviderProperty =
        DependencyProperty.Register("Provider", GetType(SharepointProvider), GetType(SharePointExplorerControl), New PropertyMetadata(Nothing))

    Public Property Provider() As SharepointProvider
        Get
            Return CType(GetValue(ProviderProperty), SharepointProvider)
        End Get
        Set(ByVal value As SharepointProvider)
            SetValue(ProviderProperty, value)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Runs after each change to the address, user name or password. Nothing also compares equal to
    ''' "" in VB, so either value counts as missing. Setting the address and then the user name
    ''' creates nothing; setting the password as well creates a provider. Changing any of the three
    ''' later creates a fresh one, and clearing one leaves the previous Provider in place.
    ''' </summary>
    Private Shared Sub TryCreateProvider(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
            Dim selfP = TryCast(d, SharePointExplorerControl)
            ' Assigning through the Provider wrapper goes through SetValue, so bindings on
            ' Provider see each new provider.
            If selfP.Password <> "" AndAlso selfP.UserName <> "" AndAlso selfP.Uri <> "" Then selfP.Provider = SharepointProvider.GetProvider(selfP.Uri, selfP.UserName, selfP.Password)
            selfP = Nothing
        Catch ex As Exception
            ' A failure in GetProvider is logged and swallowed, and Provider keeps whatever value
            ' it had before.
            log.Error(ex, "Sharepoint could not be accessed", Nothing)
        End Try
    End Sub

End Class
