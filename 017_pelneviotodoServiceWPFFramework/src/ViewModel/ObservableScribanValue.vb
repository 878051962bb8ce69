Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common

Namespace ViewModel
    ''' <summary>
    ''' The text of a Scriban expression (PropertyBagWrapperBase.EvaluateScriban) rendered against a record,
    ''' turned into T by the converter. It loads asynchronously and renders again on RefreshAsync.
    ''' </summary>
    Public Class ObservableScribanValue(Of T)
        Inherits ObservableValueBase(Of T)

        Private ReadOnly _Expression As String
        Private ReadOnly _Subject As ITextScriptable
        Private ReadOnly _Converter As Func(Of String, T)
        Private ReadOnly _Numeric As Boolean
        Private ReadOnly _Options As ScriptOptions

        Public Sub New(expression As String, subject As ITextScriptable, converter As Func(Of String, T), numeric As Boolean, options As ScriptOptions)
            MyBase.New(True)
            _Expression = expression
            _Subject = subject
            _Converter = converter
            _Numeric = numeric
            _Options = options
        End Sub

        Protected Overrides Function _IsNumeric() As Boolean
            Return _Numeric
        End Function

        Protected Overrides Function _GetValueAsync() As Task(Of Result(Of T))
            Return Task.Run(Function()
                                Dim text = _Subject.RenderTextScript(_Expression, _Options)
                                Return Result(Of T).FromValue(_Converter(text))
                            End Function)
        End Function
    End Class

    ''' <summary>
    ''' A failed template preparation (ViewScribanGeneratorBase.TryPrepareTemplate).
    ''' </summary>
    Public Class ScribanScriptingException
        Inherits Exception

        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class
End Namespace
