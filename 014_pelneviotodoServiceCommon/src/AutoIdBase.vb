''' <summary>
''' Gives each instance its own ID, made when it is created.
''' </summary>
Public MustInherit Class AutoIdBase

    Public ReadOnly Property ID As String = Guid.NewGuid.ToString

End Class
