''' <summary>
''' Holds a callback and its argument; GetData applies the callback to the argument and returns the
''' result.
''' </summary>
Public Class BackgroundLoaderEventArgument(Of T, TResult)
    Property CallBack As Func(Of T, TResult)
    Property Argument As T

    Public Function GetData() As TResult
        Return CallBack(Argument)
    End Function
End Class
