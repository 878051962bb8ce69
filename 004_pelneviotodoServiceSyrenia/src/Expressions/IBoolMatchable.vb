' Contract an object implements so that expression nodes can test it. Path-based checks are
' asynchronous, while the status, definition and creator checks return a Boolean directly.
Namespace Expressions
Public Interface IBoolMatchable
    Function MatchValueAsync(path As String, value As String, matchType As MatchTypes, matchOptions As MatchOptions) As Task(Of Boolean)

    Function IsEmptyAsync(path As String) As Task(Of Boolean)
    Function MatchDocumentStatus(intValue As Integer) As Boolean
    Function IsValidAsync(path As String) As Task(Of Boolean)
    Function IsOwnedAsync(path As String) As Task(Of Boolean)
    Function MatchDefinition(definition As String) As Boolean

    Function MadeByCurrentUser() As Boolean
    Function MadeByUser(userID As String) As Boolean

End Interface
End Namespace
