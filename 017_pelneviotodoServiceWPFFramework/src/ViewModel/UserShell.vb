' Wraps a user's ID, name and email as a read-only, searchable item that displays as its name and
' reports a match when the search text appears in the name or email.
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports pelnevio.Common
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Resources.Utilities
Imports pelnevio.todoService.DBAccess

Namespace ViewModel
    Public Class UserShell
        Implements IFindable

        ReadOnly Property ID As String
        ReadOnly Property UserName As String
        ReadOnly Property UserEmail As String

        Public Sub New(id As String, userName As String, userEmail As String)
            _ID = id
            _UserName = userName
            _UserEmail = userEmail

        End Sub

        Public Overrides Function ToString() As String
            Return UserName
        End Function


        Public Function Matches(pattern As SearchPattern) As Double Implements IFindable.Matches
            ' Case-insensitive substring test on name or email that scores 1.0 or 0.0; an empty
            ' search text matches every user.
            Return IIf(((UserName.ToLower.Contains(pattern.UserProvidedSearchText.ToLower) Or UserEmail.ToLower.Contains(pattern.UserProvidedSearchText.ToLower))), 1.0, 0.0)
        End Function


    End Class

End Namespace
