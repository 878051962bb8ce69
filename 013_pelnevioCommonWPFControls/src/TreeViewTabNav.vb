' A TreeView that ignores Shift+Tab key-downs, copies its selected item into the bindable
' BindingItem property, and exposes a command that calls Functions.ExpandAll on itself with a
' Boolean parameter. ExpandOnSearchToken works as a messenger token. Each time it changes, the
' control moves its SearchPattern registration from the old token to the new one. From then on,
' each received message sets AllNodesExpanded from whether the search text is empty.
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Public Class TreeViewTabNav
    Inherits TreeView

    ''' <summary>
    ''' The Shift test masks the other modifiers, so Ctrl+Shift+Tab is also swallowed before the
    ''' base TreeView sees it. Plain Tab and every other key still reach the base handler.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        If (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift AndAlso e.Key = Key.Tab Then Return
        MyBase.OnKeyDown(e)
    End Sub

    Public Shared ReadOnly AllNodesExpandedProperty As DependencyProperty = DependencyProperty.Register("AllNodesExpanded", GetType(Boolean), GetType(TreeViewTabNav), New PropertyMetadata(True))

    Public Property AllNodesExpanded() As Boolean
        Get
            Return Me.GetValue(AllNodesExpandedProperty)
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(AllNodesExpandedProperty, value)
        End Set
    End Property
    Public Shared ReadOnly BindingItemProperty As DependencyProperty = DependencyProperty.Register("BindingItem", GetType(Object), GetType(TreeViewTabNav), New PropertyMetadata(Nothing))

    Public Property BindingItem() As Object
        Get
            Return Me.GetValue(BindingItemProperty)
        End Get
        Set(ByVal value As Object)
            Me.SetValue(BindingItemProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The command parameter becomes the open flag of ToggleAll.
    ''' </summary>
    Private _ExpandAllCommand As ICommand = New RelayCommand(Of Boolean)(AddressOf ToggleAll, False)

    Public ReadOnly Property ExpandAllCommand As ICommand
        Get
            Return _ExpandAllCommand
        End Get
    End Property

    Public Sub ToggleAll(open As Boolean)
        Call Functions.ExpandAll(Me, open)
    End Sub

    Public Sub New()
        AddHandler SelectedItemChanged, AddressOf MySelectedItemChanged
    End Sub

    Public Shared ReadOnly ExpandOnSearchTokenProperty As DependencyProperty = DependencyProperty.Register("ExpandOnSearchToken", GetType(String), GetType(TreeViewTabNav), _
                                                                                                       New PropertyMetadata(New PropertyChangedCallback(AddressOf ExpandOnSearchTokenChanged)))

    Public Property ExpandOnSearchToken() As String
        Get
            Return CType(Me.GetValue(ExpandOnSearchTokenProperty), String)
        End Get
        Set(ByVal value As String)
            Me.SetValue(ExpandOnSearchTokenProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Unregistering with the old token before registering with the new one means only messages
    ''' sent with the current token reach ExpandNow. On the first change, OldValue is Nothing.
    ''' </summary>
    Private Shared Sub ExpandOnSearchTokenChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim c As TreeViewTabNav = DirectCast(d, TreeViewTabNav)

        TodoServiceLocator.GetService(Of GalaSoft.MvvmLight.Messaging.IMessenger)().Unregister(Of SearchPattern)(c, e.OldValue)
        TodoServiceLocator.GetService(Of GalaSoft.MvvmLight.Messaging.IMessenger)().Register(Of SearchPattern)(c, CStr(e.NewValue), AddressOf c.ExpandNow, False)
    End Sub

    ''' <summary>
    ''' VB string comparison treats Nothing as equal to "", so a pattern with Nothing text sets
    ''' AllNodesExpanded to False, just as an empty string does.
    ''' </summary>
    Private Sub ExpandNow(obj As SearchPattern)
        AllNodesExpanded = obj.UserProvidedSearchText <> ""
    End Sub

    ''' <summary>
    ''' Leaving Handled False lets the SelectedItemChanged event keep routing to other listeners
    ''' after BindingItem is updated.
    ''' </summary>
    Private Sub MySelectedItemChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Object))
        BindingItem = SelectedItem
        e.Handled = False
    End Sub
End Class
