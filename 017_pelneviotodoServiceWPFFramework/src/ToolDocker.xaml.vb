' Code-behind for a docking panel of tools: Orientation names the edge it sits on, ToolItems holds
' the tools, and CurrentPage with SwitchPageCommand tracks the selected page. OnFilter is the
' Filter handler a ToolCollectionViewSource uses to keep only tools whose pinned state, and
' optionally whose page, match the source's settings. This control's CurrentPage is separate from
' the view source's CurrentPage, and the filter reads only the latter.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Media.Animation

Imports GalaSoft.MvvmLight.CommandWpf

Imports pelnevio.todoService.Common
Imports pelnevio.todoService.WPFFramework.Helpers

Partial Public Class ToolDocker
    Implements INotifyPropertyChanged

#Region "Dependency Properties"
#Region "Orientation DependencyProperty"

    ''' <summary>
    ''' Orientation Dependency Property
    ''' </summary>
    Public Shared ReadOnly OrientationProperty As DependencyProperty =
        DependencyProperty.Register("Orientation", GetType(HorizontalAlignment), GetType(ToolDocker),
                                    New PropertyMetadata(HorizontalAlignment.Left))

    ''' <summary>
    ''' Gets or sets the Orientation property. 
    ''' </summary>
    Public Property Orientation() As HorizontalAlignment
        Get
            Return CType(GetValue(OrientationProperty), HorizontalAlignment)
        End Get
        Set(ByVal value As HorizontalAlignment)
            SetValue(OrientationProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Expands away from the docked edge: Left gives Right, and Right, Center or Stretch all give
    ''' Left. No change notification is raised for it, so a binding to it is not updated when
    ''' Orientation changes.
    ''' </summary>
    Public ReadOnly Property ExpandDirection() As ExpandDirection
        Get
            If Orientation = HorizontalAlignment.Left Then
                Return ExpandDirection.Right
            Else
                Return ExpandDirection.Left
            End If
        End Get
    End Property

#End Region

#Region "ToolItems DependencyProperty"

    ''' <summary>
    ''' ToolItems Dependency Property
    ''' </summary>
    Public Shared ReadOnly ToolItemsProperty As DependencyProperty =
        DependencyProperty.Register("ToolItems", GetType(ToolCollection), GetType(ToolDocker),
                                    New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Gets or sets the ToolItems property. 
    ''' </summary>
    Public Property ToolItems() As ToolCollection
        Get
            Return DirectCast(Me.GetValue(ToolItemsProperty), ToolCollection)
        End Get
        Set(ByVal value As ToolCollection)
            Me.SetValue(ToolItemsProperty, value)
        End Set
    End Property

#End Region 'ToolItems Dependency Property

#Region "CurrentPage DependencyProperty"

    ''' <summary>
    ''' CurrentPage Dependency Property
    ''' </summary>
    Public Shared ReadOnly CurrentPageProperty As DependencyProperty =
        DependencyProperty.Register("CurrentPage", GetType(Integer), GetType(ToolDocker),
                                    New PropertyMetadata(0))

#End Region 'CurrentPage Dependency Property
#End Region 'Dependency Properties

#Region "Properties"
    ''' <summary>
    ''' Starts at 0, unlike the view source's default of -1.
    ''' </summary>
    Public Property CurrentPage As Integer
        Get
            Return CInt(GetValue(CurrentPageProperty))
        End Get
        Set(value As Integer)
            SetValue(CurrentPageProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Created once per control. CanExecute is false for the page that is already current: with
    ''' CurrentPage 2, the command for 2 is disabled and the one for 3 sets CurrentPage to 3.
    ''' </summary>
    Public ReadOnly Property SwitchPageCommand As New RelayCommand(Of Integer)(AddressOf SwitchPageCommandExecute, AddressOf SwitchPageCommandCanExecute)

    Private Sub SwitchPageCommandExecute(page As Integer)
        CurrentPage = page
    End Sub

    Private Function SwitchPageCommandCanExecute(page As Integer) As Boolean
        Return Not CurrentPage = page
    End Function
#End Region ' Properties

#Region "INotifyPropertyChanged Interface"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Sub RaisePropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub
#End Region 'INotifyPropertyChanged Interface

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub OnFilter(sender As Object, e As FilterEventArgs)
        Dim tool As ToolViewWrapper = TryCast(e.Item, ToolViewWrapper)
        Dim source As ToolCollectionViewSource = TryCast(sender, ToolCollectionViewSource)

        ' Items that are not ToolViewWrapper, or senders of another type, leave e.Accepted at its
        ' default of True, so they stay visible.
        If tool IsNot Nothing AndAlso source IsNot Nothing Then
            Dim accepted As Boolean = (source.IsPinned = tool.IsPinned)
            ' A negative page skips the page test. For example, a source with IsPinned False and
            ' CurrentPage 1 accepts an unpinned tool on page 1, rejects one on page 2, and rejects
            ' every pinned tool.
            If source.CurrentPage > -1 Then accepted = accepted AndAlso source.CurrentPage = tool.Page
            e.Accepted = accepted
        End If
    End Sub
End Class
