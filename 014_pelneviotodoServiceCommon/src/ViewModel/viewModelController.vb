' Small ObservableValueBase adapters. ObservableValueLambda gets its value either from a task or
' from a delegate. StaticValue(Of T) holds a constant, and the non-generic StaticValue offers
' shared True, False and Null instances plus factories that convert an object into a constant.
Imports pelnevio.Common.Utilities
Imports Backend
Imports GalaSoft.MvvmLight

Namespace ViewModel
Public Class ObservableValueLambda(Of TSourceValue) : Inherits ObservableValueBase(Of TSourceValue)
    ''' <summary>
    ''' A task completes only once, so every load after the first returns the same awaited result.
    ''' </summary>
    Public Sub New(getValueAsyncTask As Task(Of TSourceValue))
        MyBase.New(True)
        _GetValueAsyncTask = getValueAsyncTask
    End Sub

    Public Sub New(getValueDelegate As Func(Of TSourceValue))
        MyBase.New(False)
        _GetValueDelegate = getValueDelegate
    End Sub
    Private _GetValueDelegate As Func(Of TSourceValue)
    Private _GetValueAsyncTask As Task(Of TSourceValue)
    ''' <summary>
    ''' Calls the delegate again on each synchronous read; this path is used by the delegate
    ''' constructor.
    ''' </summary>
    Protected Overrides Function _GetValue() As Result(Of TSourceValue)
        Return GetResult(_GetValueDelegate.Invoke())
    End Function
    Private Function GetResult(fromValue As TSourceValue) As Result(Of TSourceValue)
        ' A Nothing value becomes an Empty result rather than a value; for value types this check
        ' is never true.
        If fromValue Is Nothing Then Return Result(Of TSourceValue).Empty
        Return Result(Of TSourceValue).FromValue(fromValue)
    End Function
    Protected Overrides Async Function _GetValueAsync() As Task(Of Result(Of TSourceValue))
        Dim asyncResult = Await _GetValueAsyncTask
        Return GetResult(asyncResult)
    End Function

End Class

Public Class StaticValue
    ''' <summary>
    ''' Shared instances are reused by every caller; ViewModelBase.EvaluatedCondition returns True
    ''' from here.
    ''' </summary>
    Public Shared [True] As StaticValue(Of Boolean) = New StaticValue(Of Boolean)(True)
    Public Shared [False] As StaticValue(Of Boolean) = New StaticValue(Of Boolean)(False)
    Public Shared Null As StaticValue(Of Object) = New StaticValue(Of Object)(Nothing)

    Public Shared Function From(Of T)(value As T) As StaticValue(Of T)
        Return New StaticValue(Of T)(value)
    End Function
    ''' <summary>
    ''' A Nothing argument throws, while text that does not parse gives 0: "42" gives 42 and "abc"
    ''' gives 0.
    ''' </summary>
    Public Shared Function StaticLongValueFrom(value As Object) As StaticValue(Of Long)
        If value Is Nothing Then Throw New ArgumentNullException
        Dim result As Long = 0
        Long.TryParse(value.ToString, result)
        Return New StaticValue(Of Long)(result)
    End Function
    Public Shared Function StaticDoubleValueFrom(value As Object) As StaticValue(Of Double)
        If value Is Nothing Then Throw New ArgumentNullException
        Dim result As Double = 0
        ' TryParse uses the current culture here, so the accepted decimal separator depends on the
        ' machine's settings.
        Double.TryParse(value.ToString, result)
        Return New StaticValue(Of Double)(result)
    End Function
    Public Shared Function StaticStringValueFrom(value As Object) As StaticValue(Of String)
        If value Is Nothing Then Throw New ArgumentNullException
        Return New StaticValue(Of String)(value.ToString)
    End Function
End Class
''' <summary>
''' Passes False with the fixed value, as the synchronous constructor of ObservableValueLambda does.
''' </summary>
Public Class StaticValue(Of TResult) : Inherits ObservableValueBase(Of TResult)
    Public Sub New(staticValue As TResult)
        MyBase.New(False, staticValue)
    End Sub
End Class
End Namespace
