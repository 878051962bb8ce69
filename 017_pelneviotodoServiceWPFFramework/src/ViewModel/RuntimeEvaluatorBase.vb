' Evaluates a dynamic expression against a view object through ObjectWrapper, whose lookup methods
' the expression calls by path. Each lookup records its path in a register. IsNeeded can then tell
' whether a change to that path affects the expression. Every evaluation also stores its raw value
' in _LastValue.
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.data
Imports pelnevio.Common.Utilities

Namespace ViewModel
    Public Class RuntimeEvaluatorBase
        Inherits DynamicExpression(Of RuntimeEvaluatorBase.ObjectWrapper)

        Private _LastValue As Object

        Protected Overrides Function _GetValue() As Result(Of Object)
            ' The raw value is kept in _LastValue.
            Dim result = MyBase._GetValue()
            _LastValue = result.Value
            Return result
        End Function

        Public Class ObjectWrapper

            Public Sub New(ByVal source As ViewServiceObjectBase)
                _Source = source
            End Sub
            Private _Register As HashSet(Of String)
            Public ReadOnly Property Register As HashSet(Of String)
                Get
                    ' The register is created on first use and then lives as long as the wrapper,
                    ' so it collects paths across all evaluations.
                    If _Register Is Nothing Then _Register = New HashSet(Of String)
                    Return _Register
                End Get
            End Property
            ''' <summary>
            ''' used for scriban trigger detection
            ''' </summary>
            Public Function IsNeeded(ByVal path As String) As Boolean
                ' Only paths already read by ValueOf, ModelValueOf or FormattedValueOf are
                ' present, so this returns False for every path before the first evaluation.
                Return Register.Contains(path)
            End Function
            Public Function ValueOf(ByVal path As String) As ComparableValueWrapper
                ' The path is registered before the lookup, so a path that is missing or fails
                ' still counts as a dependency.
                Register.Add(path)
                Try
                    Dim p = Source.PropertyValue(path)
                    ' When there is no property value, an empty wrapper is returned instead of
                    ' Nothing.
                    If p Is Nothing Then
                        Return New ComparableValueWrapper
                    End If

                    Return New ComparableValueWrapper(p.Value)
                Catch ex As Exception
                    ' Lookup errors are logged and turned into an empty wrapper, so one bad path
                    ' does not end the evaluation.
                    ObservableValueBase.log.Error(ex, String.Format("Path {0} not found", path), Nothing)
                    Return New ComparableValueWrapper

                End Try
            End Function

            Public Function ModelValueOf(ByVal path As String) As ComparableValueWrapper
                Register.Add(path)
                ' Unlike ValueOf, this has no error handling: a failing lookup reaches the caller.
                Return New ComparableValueWrapper(Source.Property(path).GetModelValueGeneric.Value)
            End Function
            Public Function FormattedValueOf(ByVal path As String) As String
                Register.Add(path)
                Return Source.PropertyValue(path).FormattedValue
            End Function

            Public ReadOnly Property Source As ViewServiceObjectBase
        End Class
        Public Sub New(ByVal owner As ViewServiceObjectBase, ByVal expression As String)
            ' The owner is wrapped so the expression reaches it only through ObjectWrapper's
            ' methods; the remaining base arguments are Nothing and an empty string.
            MyBase.New(New ObjectWrapper(owner), expression, Nothing, "")
        End Sub
    End Class
End Namespace
