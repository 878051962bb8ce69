Imports CSharpLibrary

''' <summary>
''' Stores information about each open session
''' </summary>
Public Class SessionInfo : Inherits SessionInfoBase
    ''' <summary>
    ''' Only id, ClientID and UserID are set here; LoginTime stays 0 and ChangeFeed stays Nothing
    ''' until assigned.
    ''' </summary>
    Sub New(newUserID As String, newClientID As String, sessionID As String)
        ' The session id is stored with a "_session_" prefix, so sessionID "abc" gives id
        ' "_session_abc"; lookups by id need the same prefix.
        id = "_session_" & sessionID
        ClientID = newClientID
        UserID = newUserID
    End Sub

    Public Property UserID As String

    Public Property ClientID As String

    ''' <summary>
    ''' First Login timestamp of the client app
    ''' </summary>
    Public Property LoginTime As Long

    ''' <summary>
    ''' Describes one database change for this session
    ''' It stores the "Bookmark" of the change for the given client. It cannot be a document ID, since one DB document can change multiple times
    ''' </summary>
    Public Class DatabaseChange

        ''' <summary>
        ''' Database ID
        ''' </summary>
        Public Property DbID As String
        ''' <summary>
        ''' Document ID - optional information - it can help the locking algorithm
        ''' </summary>
        Public Property DocID As String

        ''' <summary>
        ''' Final status of this change ("COMMITED" or "ROLLBACKED")
        ''' </summary>
        Public Property Status As Integer

        ''' <summary>
        ''' Timestamp of the change in the database. It is the unique Tick in the session and Database
        ''' </summary>
        Public Property Timestamp As Long

    End Class


    ''' <summary>
    ''' The changes from this client session.
    ''' The list can be eliminated, if the session ends or in every login, when the client-session-related changes are checked.
    ''' </summary>
    Public Property ChangeFeed As List(Of DatabaseChange)

End Class
