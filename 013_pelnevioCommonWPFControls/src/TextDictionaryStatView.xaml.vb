' Code-behind of a view that exposes ExportCommand as a dependency property, so a parent can bind
' any ICommand into the view; it defaults to Nothing.
Imports System.Windows

Public Class TextDictionaryStatView

    Public Shared ReadOnly ExportCommandProperty As DependencyProperty = DependencyProperty.Register(NameOf(ExportCommand),
                                                                                                   GetType(Windows.Input.ICommand),
                                                                                                   GetType(TextDictionaryStatView),
                                                                                                   New PropertyMetadata(Nothing))
    ''' <summary>
    ''' Keep this wrapper plain: bindings set the value through SetValue directly, not through this
    ''' property.
    ''' </summary>
    Public Property ExportCommand As Windows.Input.ICommand
        Get
            Return GetValue(ExportCommandProperty)
        End Get
        Set(value As Windows.Input.ICommand)
            SetValue(ExportCommandProperty, value)
        End Set
    End Property

End Class
