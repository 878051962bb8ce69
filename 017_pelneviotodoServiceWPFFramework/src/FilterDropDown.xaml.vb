''' <summary>
''' Declares the class and adds no members or logic of its own.
''' </summary>
Public Class FilterDropDown
End Class
