' A templated drop-zone control that receives objects through the GongSolutions IDropTarget
' interface and stores them in DroppedObject or in the DroppedObjects list, depending on DropMode.
' DragOver asks the DropAccepted delegate whether the dragged data may land, Drop stores it, and
' RemoveCommand takes an item back out. Drop and RemoveItem both end by raising PropertyChanged
' for Count, which is the only way bindings learn that Count changed. The other dependency
' properties have no change callbacks and only hold values.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GalaSoft.MvvmLight.CommandWpf
Imports GongSolutions.Wpf.DragDrop
Imports pelnevio.Common.Logging
Imports NLog

Public Class DropTarget
    Inherits System.Windows.Controls.Control
    Implements INotifyPropertyChanged, GongSolutions.Wpf.DragDrop.IDropTarget

#Region " Singleton Logger "

    Private Shared ReadOnly log As New LogService(LogManager.GetCurrentClassLogger())

#End Region

#Region " Enums "
    ''' <summary>
    ''' Result of an acceptance check; DragOver blocks only Denied, so Conflict is handled the same
    ''' way as Accepted.
    ''' </summary>
    Public Enum DropAcceptances
        Accepted
        Denied
        Conflict
    End Enum

    ''' <summary>
    ''' Chooses where Drop and RemoveItem work: SingleObject keeps at most one item in
    ''' DroppedObject, and ObjectList appends to DroppedObjects. The registered default is
    ''' ObjectList.
    ''' </summary>
    Public Enum DropModes
        SingleObject
        ObjectList
    End Enum
#End Region

#Region " Statics "

    ''' <summary>
    ''' Signature of the acceptance check that DragOver calls with the dragged data.
    ''' </summary>
    Public Delegate Function AcceptDropTargetDelegate(obj As Object) As DropAcceptances

    Public Shared ReadOnly ItemTemplateProperty As DependencyProperty = DependencyProperty.Register("ItemTemplate", GetType(DataTemplate), GetType(DropTarget), New PropertyMetadata(Nothing))
    Public Shared ReadOnly DroppedObjectsProperty As DependencyProperty = DependencyProperty.Register("DroppedObjects", GetType(IList), GetType(DropTarget), New PropertyMetadata(Nothing))
    Public Shared ReadOnly DroppedObjectProperty As DependencyProperty = DependencyProperty.Register("DroppedObject", GetType(Object), GetType(DropTarget), New PropertyMetadata(Nothing))
    Public Shared ReadOnly WatermarkProperty As DependencyProperty = DependencyProperty.Register("Watermark", GetType(Object), GetType(DropTarget), New PropertyMetadata(Nothing))
    Public Shared ReadOnly WatermarkTemplateProperty As DependencyProperty = DependencyProperty.Register("WatermarkTemplate", GetType(DataTemplate), GetType(DropTarget), New PropertyMetadata(Nothing))
    Public Shared ReadOnly ItemsPanelProperty As DependencyProperty = DependencyProperty.Register("ItemsPanel", GetType(ItemsPanelTemplate), GetType(DropTarget), New PropertyMetadata(Nothing))
    Public Shared ReadOnly DropModeProperty As DependencyProperty = DependencyProperty.Register("DropMode", GetType(DropModes), GetType(DropTarget), New PropertyMetadata(DropModes.ObjectList))
    ''' <summary>
    ''' The default is the shared accept-everything delegate, so a DropTarget without its own
    ''' DropAccepted takes any non-null data. The lazy getter builds that delegate during shared
    ''' field initialization.
    ''' </summary>
    Public Shared ReadOnly DropAcceptedProperty As DependencyProperty = DependencyProperty.Register("DropAccepted", GetType(AcceptDropTargetDelegate), GetType(DropTarget), New PropertyMetadata(DefaultAcceptanceDelegate))
    Public Shared ReadOnly ButtonsStyleProperty As DependencyProperty = DependencyProperty.Register("ButtonsStyle", GetType(Style), GetType(DropTarget), New PropertyMetadata(Nothing))
    Public Shared ReadOnly IsReadOnlyProperty As DependencyProperty = DependencyProperty.Register("IsReadOnly", GetType(Boolean), GetType(DropTarget), New PropertyMetadata(Nothing))

    Private Shared _DefaultAcceptanceDelegate As AcceptDropTargetDelegate

    ''' <summary>
    ''' Points the default style key at DropTarget so WPF looks up a theme style for this type
    ''' instead of the Control one.
    ''' </summary>
    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(DropTarget), New FrameworkPropertyMetadata(GetType(DropTarget)))
    End Sub

    ''' <summary>
    ''' Built once on first read, this delegate returns Accepted for any input and is shared by
    ''' every instance as the DropAccepted default.
    ''' </summary>
    Public Shared ReadOnly Property DefaultAcceptanceDelegate As AcceptDropTargetDelegate
        Get
            If _DefaultAcceptanceDelegate Is Nothing Then
                _DefaultAcceptanceDelegate = Function(o As Object) DropAcceptances.Accepted
            End If

            Return _DefaultAcceptanceDelegate
        End Get
    End Property
#End Region

#Region " Constructor "
    Public Sub New()
    End Sub
#End Region

#Region " Drag/Drop "
    ''' <summary>
    ''' Runs on each drag movement. Null data or a Denied answer sets Effects to None and stops. Any
    ''' other answer shows a Move effect with a highlight adorner.
    ''' </summary>
    Private Sub DragOver(dropInfo As IDropInfo) Implements GongSolutions.Wpf.DragDrop.IDropTarget.DragOver
        If dropInfo.Data Is Nothing OrElse
           DropAccepted.Invoke(dropInfo.Data) = DropAcceptances.Denied Then
            dropInfo.Effects = DragDropEffects.None
            Exit Sub
        End If

            dropInfo.Effects = DragDropEffects.Move
            dropInfo.DropTargetAdorner = DropTargetAdorners.Highlight
    End Sub

    ''' <summary>
    ''' In SingleObject mode the data overwrites DroppedObject, discarding any earlier item;
    ''' otherwise TryAdd appends it. Null data does nothing, not even the Count notice. Drop does
    ''' not call DropAccepted itself.
    ''' </summary>
    Private Sub Drop(dropInfo As IDropInfo) Implements GongSolutions.Wpf.DragDrop.IDropTarget.Drop
        If dropInfo.Data IsNot Nothing Then
            If DropMode = DropModes.SingleObject Then
                DroppedObject = dropInfo.Data
            Else
                TryAdd(dropInfo.Data)
            End If

            log.Debug("Dropped: " & dropInfo.Data.ToString)
            UpdateStatus()
        End If
    End Sub

#End Region

#Region " Update Status "
    'Update any bound stuff that triggers off status
    Private Sub UpdateStatus()
        RaisePropertyChanged("Count")
    End Sub

#End Region

#Region " Dropped Objects Maintenence "
    ''' <summary>
    ''' When no list is set or bound, it creates an ObservableCollection and stores it in the
    ''' DroppedObjects dependency property, then appends. A list that already exists is appended to
    ''' as it is.
    ''' </summary>
    Private Sub TryAdd(item As Object)
        If DroppedObjects Is Nothing Then DroppedObjects = New ObservableCollection(Of Object) 'try to initialize as an observable collection

        DroppedObjects.Add(item)
    End Sub

#End Region

#Region " Remove Command "
    ''' <summary>
    ''' Being an instance field initializer, this gives each DropTarget its own command. The command
    ''' parameter is the item to remove.
    ''' </summary>
    Dim _RemoveCommand As ICommand = New RelayCommand(Of Object)(AddressOf RemoveItem)

    Public ReadOnly Property RemoveCommand() As ICommand
        Get
            Return _RemoveCommand
        End Get
    End Property

    ''' <summary>
    ''' SingleObject mode clears DroppedObject whatever item is passed, while ObjectList mode
    ''' removes the given item from DroppedObjects. Either way Count is announced again.
    ''' </summary>
    Friend Sub RemoveItem(item As Object)
        If DropMode = DropModes.SingleObject Then
            DroppedObject = Nothing
        Else
            DroppedObjects.Remove(item)
        End If

        UpdateStatus()
    End Sub

#End Region

#Region " Properties "
    Public Property ItemTemplate As DataTemplate
        Get
            Return Me.GetValue(ItemTemplateProperty)
        End Get
        Set(ByVal value As DataTemplate)
            Me.SetValue(ItemTemplateProperty, value)
        End Set
    End Property

    Public Property DroppedObjects As IList
        Get
            Return Me.GetValue(DroppedObjectsProperty)
        End Get
        Set(ByVal value As IList)
            Me.SetValue(DroppedObjectsProperty, value)
        End Set
    End Property

    Public Property DroppedObject As Object
        Get
            Return Me.GetValue(DroppedObjectProperty)
        End Get
        Set(ByVal value As Object)
            Me.SetValue(DroppedObjectProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Computed from the mode: 0 or 1 in SingleObject, and the list count (0 with no list) in
    ''' ObjectList. For example, two ObjectList drops into an empty control give 2.
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            If DropMode = DropModes.SingleObject Then
                Return If(DroppedObject IsNot Nothing, 1, 0)
            Else
                Return If(DroppedObjects IsNot Nothing, DroppedObjects.Count, 0)
            End If
        End Get
    End Property

    Public Property Watermark As Object
        Get
            Return Me.GetValue(WatermarkProperty)
        End Get
        Set(ByVal value As Object)
            Me.SetValue(WatermarkProperty, value)
        End Set
    End Property

    Public Property WatermarkTemplate As DataTemplate
        Get
            Return Me.GetValue(WatermarkTemplateProperty)
        End Get
        Set(ByVal value As DataTemplate)
            Me.SetValue(WatermarkTemplateProperty, value)
        End Set
    End Property

    Public Property ItemsPanel As ItemsPanelTemplate
        Get
            Return Me.GetValue(ItemsPanelProperty)
        End Get
        Set(ByVal value As ItemsPanelTemplate)
            Me.SetValue(ItemsPanelProperty, value)
        End Set
    End Property


    Public Property DropMode As DropModes
        Get
            Return Me.GetValue(DropModeProperty)
        End Get
        Set(ByVal value As DropModes)
            Me.SetValue(DropModeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The delegate lives in a dependency property so it can be bound. A new value takes effect on
    ''' the next DragOver.
    ''' </summary>
    Public Property DropAccepted As AcceptDropTargetDelegate
        Get
            Return Me.GetValue(DropAcceptedProperty)
        End Get
        Set(ByVal value As AcceptDropTargetDelegate)
            Me.SetValue(DropAcceptedProperty, value)
        End Set
    End Property

    Public Property ButtonsStyle As Style
        Get
            Return Me.GetValue(ButtonsStyleProperty)
        End Get
        Set(value As Style)
            Me.SetValue(ButtonsStyleProperty, value)
        End Set
    End Property

    Public Property IsReadOnly As Boolean
        Get
            Return Me.GetValue(IsReadOnlyProperty)
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(IsReadOnlyProperty, value)
        End Set
    End Property

#End Region

#Region " Property Changed "

    ''' <summary>
    ''' Raised only for Count; the dependency properties notify through the dependency property
    ''' system instead.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub RaisePropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

#End Region

End Class
