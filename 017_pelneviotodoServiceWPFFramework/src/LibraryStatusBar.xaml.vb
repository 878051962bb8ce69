' Holds a SelectorBase in a dependency property, Nothing by default, so the status bar can be
' bound to a selector; it has no other logic.
Imports System.Windows
Imports pelnevio.todoService.Common.ViewModel

Public Class LibraryStatusBar

    Public Shared ReadOnly SelectorProperty As DependencyProperty =
        DependencyProperty.Register(
            "Selector", GetType(SelectorBase), GetType(LibraryStatusBar), New PropertyMetadata(Nothing))
    Public Property Selector As SelectorBase
        Get
            Return GetValue(SelectorProperty)
        End Get
        Set(value As SelectorBase)
            SetValue(SelectorProperty, value)
        End Set
    End Property

End Class
