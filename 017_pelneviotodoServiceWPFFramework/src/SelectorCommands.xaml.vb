Imports System.ComponentModel
Imports System.Windows
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel
''' <summary>
''' A WPF control that holds a collection view, a selector and a list of descriptive commands as
''' dependency properties. Assigning a non-null TargetCollection fills Selector with a
''' CollectionViewSelector wrapping that view. BatchCommands is stored without any change callback.
''' </summary>
Public Class SelectorCommands

    ''' <summary>
    ''' Changing this value runs TargetCollectionChanged, which rebuilds Selector.
    ''' </summary>
    Public Shared ReadOnly TargetCollectionProperty As DependencyProperty =
        DependencyProperty.Register("TargetCollection", GetType(ICollectionView), GetType(SelectorCommands), New PropertyMetadata(AddressOf TargetCollectionChanged))

    ''' <summary>
    ''' Defaults to Nothing until it is assigned directly or a non-null TargetCollection is set.
    ''' </summary>
    Public Shared ReadOnly SelectorProperty As DependencyProperty =
        DependencyProperty.Register("Selector", GetType(SelectorBase), GetType(SelectorCommands), New PropertyMetadata(Nothing))

    Public Shared ReadOnly BatchCommandsProperty As DependencyProperty =
        DependencyProperty.Register("BatchCommands", GetType(IEnumerable(Of IDescriptiveCommand)), GetType(SelectorCommands), New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Loads the markup half of this partial class, so the elements it declares exist once the
    ''' constructor returns.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub


    ''' <summary>
    ''' WPF bindings and styles call SetValue directly and skip these wrappers, so reactions to
    ''' changes must live in the registered callback, never in the setters.
    ''' </summary>
    Public Property TargetCollection As ICollectionView
        Set(value As ICollectionView)
            SetValue(TargetCollectionProperty, value)
        End Set
        Get
            Return DirectCast(GetValue(TargetCollectionProperty), ICollectionView)
        End Get
    End Property

    Public Property Selector As SelectorBase
        Set(value As SelectorBase)
            SetValue(SelectorProperty, value)
        End Set
        Get
            Return DirectCast(GetValue(SelectorProperty), SelectorBase)
        End Get
    End Property

    Public Property BatchCommands As IEnumerable(Of IDescriptiveCommand)
        Set(value As IEnumerable(Of IDescriptiveCommand))
            SetValue(BatchCommandsProperty, value)
        End Set
        Get
            Return DirectCast(GetValue(BatchCommandsProperty), IEnumerable(Of IDescriptiveCommand))
        End Get
    End Property

    ''' <summary>
    ''' Every non-null view replaces Selector with a new CollectionViewSelector that wraps it,
    ''' overwriting any Selector bound from outside. Setting TargetCollection to Nothing keeps the
    ''' previous Selector.
    ''' </summary>
    Private Shared Sub TargetCollectionChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If e.NewValue Is Nothing Then Exit Sub

        ' The cast of d holds because the callback is registered only on SelectorCommands' own
        ' property.
        DirectCast(d, SelectorCommands).Selector = New CollectionViewSelector(DirectCast(e.NewValue, ICollectionView))
    End Sub

End Class
