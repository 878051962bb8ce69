''' <summary>
''' Holds one command's route, user, parameter and ID, plus tick timestamps; IssuedTimestamp
''' defaults to the moment of construction.
''' </summary>
Public Class CommandContext
    Public Property Route As String
    Public Property UserID As String
    Public Property CommandParameter As Object
    Public Property IssuedTimestamp As Long = Date.Now.Ticks
    Public Property StartTimestamp As Long
    Public Property DoneTimestamp As Long
    Public Property CommandID As Integer
End Class
