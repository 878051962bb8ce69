''' <summary>
''' Grid view that adds nothing beyond what it inherits from SubObjectGridView.
''' </summary>
Public Class ObjectGridView
    Inherits SubObjectGridView
End Class
