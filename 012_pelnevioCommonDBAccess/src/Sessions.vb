Imports CSharpLibrary
''' <summary>
''' Holds all open sessions of one user; ActiveSessions has no initializer, so it stays Nothing
''' until a caller assigns a list.
''' </summary>
Public Class Sessions
    Inherits SessionInfoBase

    ''' <summary>
    ''' Represents a single active session info.
    ''' </summary>
    Public Class ActiveSession
        Inherits SessionInfoBase
        ''' <summary>
        ''' The unique ID for database access (Database_ID)
        ''' </summary>
        Public Property SessionID As String
        ''' <summary>
        ''' Expiration date of this connection (either renewed or closed)
        ''' </summary>
        Public Property expires As Long

    End Class

    ''' <summary>
    ''' List of databases opened at one time for a certain user.
    ''' </summary>
    Public Property ActiveSessions As List(Of ActiveSession)

End Class
