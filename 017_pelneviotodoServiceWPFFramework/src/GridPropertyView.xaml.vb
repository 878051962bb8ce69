''' <summary>
''' Declares the view class; it adds no code-behind logic of its own.
''' </summary>
Public Class GridPropertyView

End Class
