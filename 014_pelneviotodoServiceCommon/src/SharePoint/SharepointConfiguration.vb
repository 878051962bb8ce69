' Holds SharePoint connection settings and derives an authenticator and a URI-check callback from
' them; the constructor turns root folders into strings and adapts an untyped callback.
Namespace SharePoint
Public Class SharepointConfiguration

    Public Property UserName As String
    Public Property Password As String
    Public Property Uri As String

    Public ReadOnly Property Authenticator As ISharepointAuthenticator
        Get
            ' A new PlainAuthenticator is built on each read, so later changes to UserName or
            ' Password take effect.
            Return New PlainAuthenticator(UserName, Password)
        End Get
    End Property

    Public Sub New(userName As String, password As String, uri As String, rootFolders As IList, assertMoveUri As Func(Of Object, Object))
        Me.UserName = userName
        Me.Password = password
        Me.Uri = uri
        ' Each item goes through CStr, so a 5 becomes "5"; a null list throws.
        Me.RootFolders = rootFolders.Cast(Of Object).Select(Function(i) CStr(i)).ToList
        If assertMoveUri IsNot Nothing Then
            ' DirectCast makes a callback result that is not a Uri throw InvalidCastException when
            ' invoked.
            Me._AssertMoveUri = Function(u As System.Uri) DirectCast(assertMoveUri.Invoke(u), System.Uri)
        End If
    End Sub

    Public RootFolders As List(Of String)

    Private _AssertMoveUri As Func(Of System.Uri, System.Uri)
    Public Property AssertMoveUri As Func(Of System.Uri, System.Uri)
        Get
            ' With no callback set, the identity function is returned, so the URI passes through
            ' unchanged.
            Return If(_AssertMoveUri, Function(x As System.Uri) x)
        End Get
        Set(value As Func(Of System.Uri, System.Uri))
            _AssertMoveUri = value
        End Set
    End Property

End Class
End Namespace
