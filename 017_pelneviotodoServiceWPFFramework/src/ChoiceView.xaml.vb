' Code-behind for a view that exposes a bindable SourceList of choices and uses it to turn the
' view's own DataContext value into readable text, falling back to a fixed error marker.
Imports System.Windows
Imports pelnevio.todoService.Definition

Public Class ChoiceView

    Public Shared ReadOnly SourceListProperty As DependencyProperty = DependencyProperty.Register("SourceList", GetType(DefinitionChoicesBase), GetType(ChoiceView), New PropertyMetadata(Nothing))

    Public Property SourceList As DefinitionChoicesBase
        Get
            Return GetValue(SourceListProperty)
        End Get
        Set(value As DefinitionChoicesBase)
            SetValue(SourceListProperty, value)
        End Set
    End Property

    Public ReadOnly Property ReadableDescription As String
        Get
            Try
                ' Any exception, including one caused by SourceList being Nothing, produces the
                ' marker text instead of reaching the binding.
                Return SourceList.GetTextByValue(Me.DataContext)
            Catch ex As Exception
                Return "#Fehler"
            End Try
        End Get
    End Property
End Class
