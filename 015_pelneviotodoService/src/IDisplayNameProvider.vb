''' <summary>
''' Supplies display text per path, plus the text used for the _ID path.
''' </summary>
Public Interface IDisplayNameProvider
    Function GetDisplayText(path As String) As Task(Of String)
    Function DisplayNameID() As String
End Interface
