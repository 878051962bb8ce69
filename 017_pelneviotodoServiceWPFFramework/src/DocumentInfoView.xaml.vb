''' <summary>
''' Adds no members or behavior of its own to the view class.
''' </summary>
Public Class DocumentInfoView

End Class
