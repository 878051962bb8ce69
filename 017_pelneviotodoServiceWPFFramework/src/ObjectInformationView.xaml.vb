''' <summary>
''' Empty class body that adds no members of its own.
''' </summary>
Public Class ObjectInformationView
End Class
