''' <summary>
''' Code-behind for this view; the class declares no members here.
''' </summary>
Public Class SingleWeightChoiceView

End Class
