' Defines a content control for a dropped item, styled by a default style keyed on its own type.
' It carries bindable properties for a remove command, a read-only flag and a style for its
' buttons. A plain string names the remove icon.
Imports System.Windows
Imports System.Windows.Input

Public Class DroppedItem
    Inherits System.Windows.Controls.ContentControl

	''' <summary>
	''' RemoveIcon is a plain property, so it can be set in XAML but cannot be a binding target and
	''' raises no change notification.
	''' </summary>
	Public Property RemoveIcon As String = "delete-circle"

    Public Shared ReadOnly ButtonsStyleProperty As DependencyProperty =
        DependencyProperty.Register("ButtonsStyle", GetType(Style), GetType(DroppedItem), New PropertyMetadata(Nothing))

    Public Property ButtonsStyle As Style
        Get
            Return GetValue(ButtonsStyleProperty)
        End Get
        Set(value As Style)
            SetValue(ButtonsStyleProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' RemoveCommand stays Nothing until a command is supplied, through a binding, a style setter
    ''' or a direct assignment.
    ''' </summary>
    Public Shared ReadOnly RemoveCommandProperty As DependencyProperty =
        DependencyProperty.Register("RemoveCommand", GetType(ICommand), GetType(DroppedItem), New PropertyMetadata(Nothing))

    Public Property RemoveCommand As ICommand
        Get
            Return GetValue(RemoveCommandProperty)
        End Get
        Set(value As ICommand)
            SetValue(RemoveCommandProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' IsReadOnly defaults to False, so items are removable unless a caller sets it.
    ''' </summary>
    Public Shared ReadOnly IsReadOnlyProperty As DependencyProperty =
        DependencyProperty.Register("IsReadOnly", GetType(Boolean), GetType(DroppedItem), New PropertyMetadata(False))

    Public Property IsReadOnly As Boolean
        Get
            Return GetValue(IsReadOnlyProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsReadOnlyProperty, value)
        End Set
    End Property


    Shared Sub New()

        ' As in Drawer, overriding the default style key makes WPF resolve the theme style for
        ' DroppedItem itself rather than the ContentControl style.
        FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata(GetType(DroppedItem), New FrameworkPropertyMetadata(GetType(DroppedItem)))

    End Sub
End Class
