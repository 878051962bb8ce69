''' <summary>
''' Lets a view object report the ID of its service object.
''' </summary>
Public Interface IViewServiceObject

    Function GetServiceObjectID() As String

End Interface
