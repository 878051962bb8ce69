''' <summary>
''' Plain data holder for an interaction's title, description, icon name and color.
''' </summary>
Public Class InteractionBase
    Public Property Title As String
    Public Property Description As String
    Public Property IconName As String
    Public Property Color As String

End Class
