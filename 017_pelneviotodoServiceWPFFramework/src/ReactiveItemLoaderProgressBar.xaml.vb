''' <summary>
''' Empty class body: it declares no members or behaviour of its own.
''' </summary>
Public Class ReactiveItemLoaderProgressBar

End Class
