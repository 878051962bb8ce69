Imports System.Windows.Controls
Imports GalaSoft.MvvmLight
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.Syrenia.Expressions

Namespace ViewModel.AutoFilters
    Public Class CustomFilter
        Inherits FilterViewBase

        ''' <summary>
        ''' Sets the filter up through the base constructor with the provider and path, then keeps
        ''' the caller's expression text in the Expression member inherited from FilterViewBase.
        ''' </summary>
        Public Sub New(provider As IDataGridPropertyProvider, path As PathInfo, expression As String)
            MyBase.New(provider, path)

            Me.Expression = expression
        End Sub

        Public Overrides Function _Match(value As Object) As Boolean
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class CustomTextFilter
        Inherits InputTextFilterBase

        Public Sub New(def As DefinitionText, provider As IDataGridPropertyProvider, path As PathInfo)
            MyBase.New(def, provider, path)
        End Sub

        Public Overrides Function _Match(value As Object) As Boolean
            Try
                ' Asks the base's SourceDefinition whether the value contains the user's typed
                ' text, with no extra match options.
                Return SourceDefinition.Match(value, UserText, MatchTypes.Contains, MatchOptions.None)
            Catch ex As Exception
                ' Any exception raised while matching counts as a non-match, so the value is
                ' excluded instead of the error propagating.
                Return False
            End Try
        End Function
    End Class
End Namespace
