' Implements a paged tool panel. Toolbar owns a ToolCollection whose observable Tools list holds
' ToolContainer wrappers around IToolViewModel objects; DemoTool supplies sample tools for
' SpawnCommand. Changes to the list, to a tool's IsPinned or IsFullPage, or to ToolsPerPage all
' reach OnToolsChanged, which reassigns page positions, resizes Pages and tells each ToolPage to
' re-query. Toolbar sets ToolsPerPage from the panel height and changes page through CurrentPage.
Imports System.Windows
Imports System.Windows.Controls
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.CommandWpf

''' <summary>
''' Demo class for a tool that can be spawned from the <see cref="Toolbar"/>
''' </summary>
Public Class DemoTool
    Inherits ToolCollection.ToolContainer

    ''' <summary>
    ''' Binds a new ViewDemoTool to the host's ToolCollection, which its flag setters notify; adding
    ''' it to the list is left to the caller.
    ''' </summary>
    Public Sub New(host As Toolbar)
        MyBase.New(New ViewDemoTool, host.Tools)
        ' Closing removes the tool from its host's collection, so the host is kept here.
        Me.Host = host
    End Sub
    ''' <summary>
    ''' Only ever incremented, so numbers are not reused: the third tool created is Demo Tool 3 with
    ''' icon numeric-3-box even after earlier ones close.
    ''' </summary>
    Private Shared ToolCount As Integer = 0

    Public Class ViewDemoTool
        Implements IToolViewModel
        Private _Number As Integer = 0
        Public Sub New()
            DemoTool.ToolCount += 1
            _Number = DemoTool.ToolCount
        End Sub

        Public ReadOnly Property Title As String Implements IToolViewModel.Title
            Get
                Return $"Demo Tool {_Number}"
            End Get
        End Property

        Public ReadOnly Property Icon As String Implements IToolViewModel.Icon
            Get
                Return $"numeric-{_Number}-box"
            End Get
        End Property

        Property IsSelected As Boolean Implements IToolViewModel.IsSelected

    End Class
End Class

''' <summary>
''' The ToolBar Control, and the <see cref="ToolCollection"/> that it needs to function.
''' </summary>
Public Class Toolbar
    Inherits ContentControl
    Implements ISizeReciever


    ''' <summary>
    ''' The Boolean parameter becomes IsPinned; True triggers a redistribution before Add, and Add
    ''' triggers another that moves CurrentPage to the last page.
    ''' </summary>
    Private _SpawnCommand As Input.ICommand = New RelayCommand(Of Boolean)(Sub(b)
                                                                              Tools.Tools.Add(New DemoTool(Me) With {
                                                                                        .IsPinned = b
                                                                                       })
                                                                          End Sub)

    ''' <summary>
    ''' Clearing redistributes with no tools, so Pages empties and CurrentPage becomes -1.
    ''' </summary>
    Private _CloseAllCommand As New RelayCommand(Sub() Tools.Tools.Clear())

    Private _NewVerticalTabGroupCommand As New RelayCommand(Sub()
                                                            End Sub,
                                                            Function() False)
    ''' <summary>
    ''' Sender must be a DynamicGridItemsControl; its height divided by MinToolHeight gives tools
    ''' per page, and the positive check avoids dividing by zero. Example: 950/300 = 3.17 gives 3;
    ''' 100/300 gives 0, raised to 1. CInt rounds halves to even, so 750/300 = 2.5 gives 2.
    ''' </summary>
    Public Sub OnSizeChanged(sender As Object, e As SizeChangedEventArgs) Implements ISizeReciever.OnSizeChanged
        If e.HeightChanged AndAlso MinToolHeight > 0 Then
            With CType(sender, DynamicGridItemsControl)
                Dim ToolCount = CInt(.ActualHeight / MinToolHeight)
                If ToolCount = 0 Then
                    Tools.ToolsPerPage = 1
                Else
                    Tools.ToolsPerPage = ToolCount
                End If
            End With

        End If
    End Sub
    Public Property Tools As ToolCollection
        Get
            Return GetValue(ToolsProperty)
        End Get
        Set(value As ToolCollection)
            SetValue(ToolsProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Each Toolbar is given its own ToolCollection in its constructor, unless Tools is set.
    ''' </summary>
    Public Shared ReadOnly ToolsProperty As DependencyProperty = DependencyProperty.Register("Tools", GetType(ToolCollection), GetType(Toolbar), New PropertyMetadata(Nothing))

    Public ReadOnly Property SpawnCommand As Input.ICommand
        Get
            Return _SpawnCommand
        End Get
    End Property

    Public ReadOnly Property CloseAllCommand As RelayCommand
        Get
            Return _CloseAllCommand
        End Get
    End Property

    Public ReadOnly Property NewVerticalTabGroupCommand As RelayCommand
        Get
            Return _NewVerticalTabGroupCommand
        End Get
    End Property

    Public Property TemplateSelector As Controls.DataTemplateSelector
        Get
            Return GetValue(TemplateSelectorProperty)
        End Get
        Set(value As Controls.DataTemplateSelector)
            SetValue(TemplateSelectorProperty, value)
        End Set
    End Property
    Public Shared ReadOnly TemplateSelectorProperty As DependencyProperty = DependencyProperty.Register("TemplateSelector", GetType(Controls.DataTemplateSelector), GetType(Toolbar), New PropertyMetadata(Nothing))

    Public Property MinToolHeight As Double
        Get
            Return GetValue(MinToolHeightProperty)
        End Get
        Set(value As Double)
            SetValue(MinToolHeightProperty, value)
        End Set
    End Property
    Public Shared ReadOnly MinToolHeightProperty As DependencyProperty = DependencyProperty.Register("MinToolHeight", GetType(Double), GetType(Toolbar), New PropertyMetadata(300.0R))

    Private _FocusToolCommand As Input.ICommand = New RelayCommand(Of ToolCollection.ToolContainer)(AddressOf FocusTool)

    Public ReadOnly Property FocusToolCommand As Input.ICommand
        Get
            Return _FocusToolCommand
        End Get
    End Property

    ''' <summary>
    ''' Shows the page holding the tool, using the PagePosition last assigned by
    ''' UpdatePageDistribution.
    ''' </summary>
    Private Sub FocusTool(obj As ToolCollection.ToolContainer)
        Tools.CurrentPage = obj.PagePosition
    End Sub

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(Toolbar), New FrameworkPropertyMetadata(GetType(Toolbar)))
    End Sub

    Public Sub New()
        ' Set per instance here because an object given as the metadata default would be shared by
        ' every Toolbar.
        SetValue(ToolsProperty, New ToolCollection)
    End Sub

End Class

''' <summary>
'''   A collection of <see cref="ToolContainer"/>s, plus extra stuff to make them play nice with the <see cref="Toolbar"/>
''' </summary>
''' <remarks>
'''   Has to exist so that we can invoke RaisePropertyChanged. Accessed via the <see cref="Toolbar.Tools"/> property.
''' </remarks>
Public Class ToolCollection
    Inherits ObservableObject

    Private _ToolsPerPage As Integer
    Public Property ToolsPerPage As Integer
        Get
            Return _ToolsPerPage
        End Get
        Set(value As Integer)
            ' Redistributes only on a real change; the Nothing argument means CurrentPage is
            ' clamped but not sent to the last page.
            If [Set](Function() ToolsPerPage, _ToolsPerPage, value) Then OnToolsChanged(Nothing)
        End Set
    End Property

    Private _Tools As ObjectModel.ObservableCollection(Of ToolContainer)
    Public ReadOnly Property Tools As ObjectModel.ObservableCollection(Of ToolContainer)
        Get
            If _Tools Is Nothing Then
                _Tools = New ObjectModel.ObservableCollection(Of ToolContainer)()
                ' Created on first access and wired to OnToolsChanged, so every add, remove, move
                ' or clear redistributes.
                AddHandler _Tools.CollectionChanged, Sub(s, e) OnToolsChanged(e)
            End If
            Return _Tools
        End Get
    End Property

    Private _CurrentPage As Integer = 0
    Public Property CurrentPage As Integer
        Get
            Return _CurrentPage
        End Get
        Set(value As Integer)
            [Set](Function() CurrentPage, _CurrentPage, value)
            RaisePropertyChanged(Function() NotVisible)
        End Set
    End Property

    ''' <summary>
    ''' Re-announces the deferred filtered views, redistributes, then fixes CurrentPage: it is
    ''' pulled back if pages were removed, and moved to the last page whenever items were added.
    ''' Example: with CurrentPage 2, shrinking to 2 pages sets it to 1; with no pages it becomes -1.
    ''' </summary>
    Private Sub OnToolsChanged(e As Specialized.NotifyCollectionChangedEventArgs)
        RaisePropertyChanged(Function() NonFullPage)
        RaisePropertyChanged(Function() FullPage)
        RaisePropertyChanged(Function() Pinned)
        RaisePropertyChanged(Function() UnPinned)
        UpdatePageDistribution()
        If CurrentPage > Pages.Count - 1 OrElse (e IsNot Nothing AndAlso e.NewItems IsNot Nothing AndAlso e.NewItems.Count > 0) Then CurrentPage = Pages.Count - 1
        RaisePropertyChanged(Function() NotVisible)

    End Sub

    ''' <summary>
    ''' Gives each full-page tool its own page first, then spreads the other unpinned tools over as
    ''' few pages as ToolsPerPage allows, balancing counts. Example: one full-page tool and 5 others
    ''' with ToolsPerPage 4 gives PageCount 2 and 3 per page: page 0 holds the full-page tool, page
    ''' 1 three tools, page 2 two. Pinned tools keep their old PagePosition.
    ''' </summary>
    Private Sub UpdatePageDistribution()

        Dim i = 0
        Dim tc = 0
        ' Last page index used; stays -1 with no unpinned tools, which empties Pages.
        Dim imax = -1


        For Each t In FullPage
            t.PagePosition = i
            imax = i
            i += 1
        Next


        Dim ToolCount = NonFullPage.Count
        ' The / operator yields a Double. While ToolsPerPage is still 0, 3 tools give infinity,
        ' the per-page count becomes 0 and tc never matches it, so all share one page; with no
        ' tools 0/0 is NaN and the block is skipped.
        Dim PageCount = Math.Ceiling(ToolCount / ToolsPerPage)
        If PageCount > 0 Then
            Dim ToolsPerPage = Math.Ceiling(ToolCount / PageCount)
            For Each t In NonFullPage
                tc += 1
                t.PagePosition = i
                ' imax is recorded before i advances, so a page filled exactly adds no empty
                ' trailing page.
                imax = i

                If tc = ToolsPerPage Then
                    tc = 0
                    i += 1
                End If
            Next

        End If

        ' Existing ToolPage objects are only trimmed or appended at the end, so each keeps its
        ' Index across redistributions.
        While Pages.Count > imax + 1
            Pages.RemoveAt(Pages.Count - 1)
        End While

        While Pages.Count < imax + 1
            Pages.Add(New ToolPage(Pages.Count, Me))
        End While
        ' Tools may move between pages that survive, so every page must re-query.
        For Each pg In Pages
            pg.UpdateTools()
        Next


    End Sub
    Private _Pages As ObjectModel.ObservableCollection(Of ToolPage)
    Public ReadOnly Property Pages As ObjectModel.ObservableCollection(Of ToolPage)
        Get
            If _Pages Is Nothing Then _Pages = New ObjectModel.ObservableCollection(Of ToolPage)
            Return _Pages
        End Get
    End Property

    ''' <summary>
    ''' These views are deferred queries re-evaluated on each enumeration; pinned tools belong to
    ''' neither FullPage nor NonFullPage and are never paginated.
    ''' </summary>
    Public ReadOnly Property Pinned As IEnumerable(Of ToolContainer)
        Get
            Return From Tool In Tools Where Tool.IsPinned = True
        End Get
    End Property

    Public ReadOnly Property UnPinned As IEnumerable(Of ToolContainer)
        Get
            Return From Tool In Tools Where Tool.IsPinned = False
        End Get
    End Property

    Public ReadOnly Property NonFullPage As IEnumerable(Of ToolContainer)
        Get
            Return From Tool In Tools Where Not Tool.IsPinned AndAlso Not Tool.IsFullPage
        End Get
    End Property

    Public ReadOnly Property FullPage As IEnumerable(Of ToolContainer)
        Get
            Return From Tool In Tools Where Not Tool.IsPinned AndAlso Tool.IsFullPage
        End Get
    End Property

    Public Class ToolPage
        Inherits ObservableObject

        Public ReadOnly Property Index As Integer

        Public ReadOnly Property Host As ToolCollection

        Public Sub New(index As Integer, host As ToolCollection)
            _Index = index
            _Host = host
        End Sub

        Friend Sub UpdateTools()
            RaisePropertyChanged(Function() Tools)
        End Sub

        ''' <summary>
        ''' Live filter on PagePosition; UpdateTools only raises a change so bindings re-run it.
        ''' </summary>
        Public ReadOnly Property Tools As IEnumerable(Of ToolContainer)
            Get
                Return From t In _Host.UnPinned Where t.PagePosition = _Index
            End Get
        End Property
    End Class


    Public ReadOnly Property NotVisible As List(Of ToolContainer)
        Get
            ' Pinned tools are included when their PagePosition differs; the result is copied into
            ' a fresh list on every read.
            Return (From tool In Tools Where tool.PagePosition <> CurrentPage).ToList
        End Get
    End Property

    ''' <summary>
    ''' Container for individual tools added to the <see cref="ToolCollection"/>
    ''' </summary>
    Public Class ToolContainer
        Inherits ContainerBase(Of IToolViewModel)
        ''' <summary>
        ''' Owning collection, told directly when IsPinned or IsFullPage change.
        ''' </summary>
        Private _Collection As ToolCollection
        Public Sub New(model As IToolViewModel, host As ToolCollection)
            MyBase.New(model)
            _Collection = host
        End Sub

        Protected Overrides Function _GetSelected() As Boolean
            Return Model.IsSelected
        End Function

        Protected Overrides Sub _SetSelected(value As Boolean)
            Model.IsSelected = value
        End Sub

        Friend Overrides Function _GetTitle() As String
            Return Model.Title
        End Function

        Friend Overrides Function _GetIconName() As String
            Return Model.Icon
        End Function

        Friend Overrides Function _CanClose() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Needs Host to be set, as DemoTool does; the removal fires CollectionChanged and
        ''' redistributes.
        ''' </summary>
        Friend Overrides Sub _Close()
            Host.Tools.Tools.Remove(Me)
        End Sub


        Private _IsPinned As Boolean
        Public Property IsPinned As Boolean
            Get
                Return _IsPinned
            End Get
            Set(value As Boolean)
                If [Set](Function() IsPinned, _IsPinned, value) Then _Collection.OnToolsChanged(Nothing)
            End Set
        End Property


        Private _IsFullPage As Boolean = False

        Public Property IsFullPage As Boolean
            Get
                Return _IsFullPage
            End Get
            Set(value As Boolean)
                [Set](Function() IsFullPage, _IsFullPage, value)
                ' Unlike IsPinned, redistributes on every assignment, even with an unchanged
                ' value.
                _Collection.OnToolsChanged(Nothing)
            End Set
        End Property

        Private _PagePosition As Integer
        Public Property PagePosition As Integer
            Get
                Return _PagePosition
            End Get
            Set(value As Integer)
                ' Raises PropertyChanged only; it does not itself trigger redistribution.
                [Set](Function() PagePosition, _PagePosition, value)
            End Set
        End Property

    End Class


End Class
