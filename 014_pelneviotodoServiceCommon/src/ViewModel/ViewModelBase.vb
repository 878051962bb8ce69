' Abstract base for every view model in a tree: it links parents and children, builds children
' lazily, identifies itself by ID and broadcasts selection and dirty changes as
' ViewModelStateChangedMessage. Subclasses customise it through the protected overridable
' underscore hooks that the public members wrap, such as _GetChildren, _GetDisplayName,
' _RefreshAsync and _PreloadAsync. ShowDetails, Reevaluate, Match, PreloadAsync and the Find
' methods walk Children downward, while FindParent, TryGetParent and HostVM walk ParentVM upward.
' A busy overlay is set with SetBusy and stays until NotBusy runs, either directly or when the
' BusyBlocker returned by AsyncInteraction is disposed.
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Behaviors
Imports pelnevio.todoService.Common.Enumerations
Imports pelnevio.todoService.Enumerations
Imports pelnevio.todoService.ViewModel
Imports System.Windows.Input
Imports GalaSoft.MvvmLight.CommandWpf
Imports System.Xml.Linq

Namespace ViewModel
Public MustInherit Class ViewModelBase
    Inherits GalaSoft.MvvmLight.ViewModelBase
    Implements IRefreshable
    Implements IFindable
    Implements IResponsiveItem
    Implements IEquatable(Of ViewModelBase)
    Implements IDisposable
    Implements ISelectableItem
    Implements IConfirmer
    Implements IComparable
    Implements IComparable(Of ViewModelBase)
    Implements IUndoable
    Implements IPreloadable
    ''' <summary>
    ''' One logger shared by all instances; it records disposal and the warnings that comparison and
    ''' preloading swallow.
    ''' </summary>
    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)

    Sub New(ByVal desc As ViewModelDescriptorBase)
        MyBase.New(TodoServiceLocator.GetService(Of GalaSoft.MvvmLight.Messaging.IMessenger))
        If desc IsNot Nothing Then AssignDescriptor(desc)
    End Sub

    ''' <summary>
    ''' Values are powers of two so they can be combined; Faulty Or Alert gives 10.
    ''' </summary>
    <Flags()>
    Public Enum Highlightings
        None = 0
        Validated = 1
        Faulty = 2
        SearchResult = 4
        Alert = 8
    End Enum

    ''' <summary>
    ''' A single EmptyViewModel instance shared by every caller of Empty.
    ''' </summary>
    Private Shared _Empty As New EmptyViewModel
    Public Shared ReadOnly Property Empty As EmptyViewModel
        Get
            Return _Empty
        End Get
    End Property


    Private _IsOutdated As Boolean = False
    Public ReadOnly Property IsOutdated As Boolean
        Get
            Return _IsOutdated
        End Get
    End Property
    ''' <summary>
    ''' One-way flag: nothing here sets IsOutdated back to False.
    ''' </summary>
    Protected Sub Outdated()
        [Set](Function() IsOutdated, _IsOutdated, True)
    End Sub

    Private _ResolveOutdatedCommand As ICommand = New RelayCommand(AddressOf ResolveOutdatedExecute)
    Public ReadOnly Property ResolveOutdatedCommand As ICommand
        Get
            Return _ResolveOutdatedCommand
        End Get
    End Property
    ''' <summary>
    ''' The base throws, so any subclass that exposes ResolveOutdatedCommand must override this.
    ''' </summary>
    Protected Overridable Sub ResolveOutdatedExecute()
        Throw New NotImplementedException()
    End Sub


    Protected _IsReadOnly As Boolean = False '! for use by dossiers 
    Public ReadOnly Property IsReadOnly As Boolean
        Get
            Return _IsReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Plain auto-property; changing it raises no PropertyChanged.
    ''' </summary>
    Public Property Highlighting As Highlightings
    Public ReadOnly Property ScriptData As DynamicPassthrough
    ''' <summary>
    ''' Each call wraps the object in a new DynamicPassthrough and assigns it through Set, which
    ''' notifies bindings of ScriptData.
    ''' </summary>
    Public Sub SetData(ByVal data As System.Dynamic.DynamicObject)
        [Set](Function() ScriptData, _ScriptData, New DynamicPassthrough(data))
    End Sub

    Protected Overridable Function _GetIndex() As Integer
        Return 0
    End Function
    Public ReadOnly Property Index As Integer
        Get
            Return _GetIndex()
        End Get
    End Property

    Protected _ItemSize As ItemSizes = ItemSizes.NormalSize
    Public Property ItemSize As ItemSizes Implements IResponsiveItem.ItemSize
        Get
            Return _ItemSize
        End Get
        Set(value As ItemSizes)
            [Set](Function() ItemSize, _ItemSize, value)
        End Set
    End Property
    Private _ToggleItemSizeCommand As RelayCommand = New RelayCommand(AddressOf ToggleItemSizeExecute)
    Public ReadOnly Property ToggleItemSizeCommand As RelayCommand
        Get
            Return _ToggleItemSizeCommand
        End Get
    End Property
    Private Sub ToggleItemSizeExecute()
        Select Case ItemSize
            ' Cycles NormalSize, then DoubleSize, then FullSize, then back to NormalSize. Any other
            ' size also goes back to NormalSize.
            Case ItemSizes.NormalSize
                ItemSize = ItemSizes.DoubleSize
            Case ItemSizes.DoubleSize
                ItemSize = ItemSizes.FullSize
            Case Else
                ItemSize = ItemSizes.NormalSize
        End Select
    End Sub

    Private _FromDescriptor As ViewModelDescriptorBase
    Public ReadOnly Property FromDescriptor() As ViewModelDescriptorBase
        Get
            Return _FromDescriptor
        End Get
    End Property
    Private _ShowDetails As Boolean
    ''' <summary>
    ''' Setting this forces Children to be built if it has not been, and each child's setter repeats
    ''' the step for its own children, so the whole subtree takes the value before this node raises
    ''' its notification.
    ''' </summary>
    Public Property ShowDetails() As Boolean
        Get
            Return _ShowDetails
        End Get
        Set(ByVal value As Boolean)
            _ShowDetails = value
            For Each child In Children
                child.ShowDetails = value
            Next
            RaisePropertyChanged(NameOf(ShowDetails))
        End Set
    End Property
    ''' <summary>
    ''' Depth-first search that tests this node before its children and returns the first match. A
    ''' predicate that throws counts as no match. The search iterates CurrentChildren snapshots, so
    ''' the tree may change while it runs.
    ''' </summary>
    Public Function FindChildByPredicate(Of T As ViewModelBase)(ByVal predicate As Func(Of T, Boolean)) As T
        If TypeOf Me Is T AndAlso TryApplyPredicate(Of T)(Me, predicate) Then
            Return Me
        End If
        For Each Child As ViewModelBase In CurrentChildren()
            Dim result As T = Child.FindChildByPredicate(Of T)(predicate)
            If result IsNot Nothing Then
                Return result
            End If
        Next
        Return Nothing
    End Function
    Private Function TryApplyPredicate(Of T)(ByVal subject As T, ByVal predicate As Func(Of T, Boolean)) As Boolean
        Try
            Return predicate(subject)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Protected Overridable Sub _OnClosed()
    End Sub

    ''' <summary>
    ''' Only ancestors are considered, never this node; the nearest ancestor of type T wins, and the
    ''' root gives Nothing.
    ''' </summary>
    Public Function FindParent(Of T As ViewModelBase)() As T
        If ParentVM IsNot Nothing Then
            If TypeOf ParentVM Is T Then
                Return ParentVM
            Else
                Return ParentVM.FindParent(Of T)
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The command parameter arrives as the function name; the base handler throws unless a
    ''' subclass overrides it.
    ''' </summary>
    Private _RunScriptCommand As ICommand = New RelayCommand(Of String)(AddressOf _OnRunScriptCommand)
    Public ReadOnly Property RunScriptCommand As ICommand
        Get
            Return _RunScriptCommand
        End Get
    End Property
    Protected Overridable Sub _OnRunScriptCommand(ByVal functionName As String)
        Throw New NotImplementedException("OnRunScriptCommand")
    End Sub

    Private _CloseCommand As ICommand = New RelayCommand(Sub() OnClosed())
    Public ReadOnly Property CloseCommand As ICommand
        Get
            Return _CloseCommand
        End Get
    End Property
    ''' <summary>
    ''' The subclass hook runs first; the ViewModelClosed message with the container's ID is sent
    ''' only when a Container has been assigned.
    ''' </summary>
    Public Sub OnClosed()
        _OnClosed()
        If Container IsNot Nothing Then ViewModelClosed.Send(Container.ID)
    End Sub

    ''' <summary>
    ''' The base hook throws; ObservableViewModelBase overrides it with a search by model type.
    ''' </summary>
    Public Function FindFirstChildByModelPredicate(Of TModelType)(ByVal predicate As Func(Of Object, Boolean)) As ViewModelBase
        Return _FindFirstChildByModelPredicate(Of TModelType)(predicate)
    End Function
    Protected Overridable Function _FindFirstChildByModelPredicate(Of TModelType)(ByVal predicate As Func(Of Object, Boolean)) As ViewModelBase
        Throw New NotImplementedException("Must implement _FindFirstChildByModelPredicate")
    End Function

    Public Property DesiredWidth As Double = 600
    Public Property FocusedContent As Boolean = False ' Suppress horizontal scrolling, when an element scrolls focus, if inside a " FocusedContent space"

    Private _UniqID As String

    ''' <summary>
    ''' Generated on first read and kept afterwards, so it stays the same for the life of the
    ''' instance.
    ''' </summary>
    Public ReadOnly Property UniqID As String
        Get
            If _UniqID = "" Then _UniqID = Guid.NewGuid.ToString
            Return _UniqID
        End Get
    End Property

    ''' <summary>
    ''' The id must not be Nothing, since ToString is called on it.
    ''' </summary>
    Public Overridable Function MatchID(ByVal id As Object) As Boolean
        Return id.ToString = Me.ID
    End Function
    Protected _ID As String = ""
    ''' <summary>
    ''' Falls back to UniqID when no _ID is set, so every instance has an ID. Equals and GetHashCode
    ''' use it, so _ID must be set before the object is put into a hashed collection.
    ''' </summary>
    Public ReadOnly Property ID As String ' Must be consistent throughout Program Execution
        Get
            If _ID = "" Then Return UniqID
            Return _ID
        End Get
    End Property

    Protected Overridable Function _OnReevaluate() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Uses Or rather than OrElse, so every child is re-evaluated even after a change has been
    ''' found: if this node returns False and the first child True, the second child still runs.
    ''' </summary>
    Public Function Reevaluate() As Boolean 'True if anything has changed
        Dim result As Boolean = _OnReevaluate()
        For Each Child In Children
            result = result Or Child.Reevaluate()
        Next
        Return result
    End Function

    ''' <summary>
    ''' The Boolean result of the refresh is discarded, and the async lambda cannot be awaited by
    ''' the command's caller.
    ''' </summary>
    Private _ReloadCommand As New RelayCommand(
         Async Sub()
             Await _RefreshAsync()
         End Sub, False)

    Public ReadOnly Property ReloadCommand As RelayCommand
        Get
            Return _ReloadCommand
        End Get
    End Property
    ''' <summary>
    ''' The options argument is ignored; both this method and ReloadCommand run the same hook.
    ''' </summary>
    Public Function RefreshAsync(Optional ByVal options As Object = Nothing) As Task(Of Boolean) Implements IRefreshable.RefreshAsync
        Return _RefreshAsync()
    End Function
    Protected Overridable Function _RefreshAsync() As Task(Of Boolean)
        Return Task.FromResult(True)
    End Function

    Public Property OriginVM As ViewModelBase
    'The original viewmodel that spawned this one (if applicable) - set by the differend implementations of OnOpenChildByDescriptor()

    Protected _Depth As Integer = 0
    Public ReadOnly Property Depth As Integer
        Get
            Return _Depth
        End Get
    End Property

    ''' <summary>
    ''' Set only through the backing field, by AddChild or by SetParent when Children is first
    ''' built.
    ''' </summary>
    Public ReadOnly Property ParentVM As ViewModelBase
    Public ReadOnly Property RelationText As String
        Get
            ' A root returns "X -> " followed by its own full type name.
            If ParentVM Is Nothing Then Return String.Format("X -> {0}", Me.GetType.FullName)
            Return String.Format("{0} -> {1}", ParentVM.GetType.FullName, Me.GetType.FullName)
        End Get
    End Property
    ''' <summary>
    ''' Reading Children here builds the lazy list first, so the new child goes after any generated
    ''' children. Only children added this way get Depth set to this node's Depth plus 1.
    ''' </summary>
    Public Sub AddChild(ByVal child As ViewModelBase)
        child._ParentVM = Me
        child._Depth = Depth + 1
        Children.Add(child)
    End Sub
    Protected Overridable Function _GetChildren() As IEnumerable(Of ViewModelBase)
        Return Enumerable.Empty(Of ViewModelBase)
    End Function
    Protected Overridable Function _AfterGetChildren(ByVal children As IEnumerable(Of ViewModelBase)) As IEnumerable(Of ViewModelBase)
        Return children
    End Function

    ''' <summary>
    ''' Returns an array copy so callers can iterate while Children is changed.
    ''' </summary>
    Public Function CurrentChildren() As IEnumerable(Of ViewModelBase)
        Return Children.ToArray()
    End Function

    Private _Children As ObservableCollectionEx(Of ViewModelBase)
    Public ReadOnly Property Children As ObservableCollectionEx(Of ViewModelBase)
        Get
            ' Built once on first read: _GetChildren supplies the items, each passes through
            ' SetParent, and _AfterGetChildren may filter or reorder the sequence before it is
            ' wrapped. Select is lazy, so SetParent runs when that sequence is enumerated.
            If _Children Is Nothing Then _Children = New ObservableCollectionEx(Of ViewModelBase)(_AfterGetChildren(_GetChildren.Select(AddressOf SetParent)))
            Return _Children
        End Get
    End Property
    Private Function SetParent(ByVal vm As ViewModelBase) As ViewModelBase
        vm._ParentVM = Me
        Return vm
    End Function


    ''' <summary>
    ''' Reads the field rather than Children, so it returns 0 before the first read of Children and
    ''' never triggers the build.
    ''' </summary>
    Public ReadOnly Property ChildCount As Integer
        Get
            If _Children Is Nothing Then Return 0
            Return _Children.Count
        End Get
    End Property

    Protected Friend Overridable Sub OnRevisit()

    End Sub

    ''' <summary>
    ''' The emptied collection is kept, so a later read of Children does not rebuild it from
    ''' _GetChildren.
    ''' </summary>
    Public Sub ClearChildren()
        If _Children IsNot Nothing Then
            _Children.Clear()
        End If
    End Sub

    Private _HostVM As ViewModelBase
    ''' <summary>
    ''' When no host was assigned, the value is recomputed on each read and never stored.
    ''' </summary>
    Public Property HostVM As ViewModelBase
        Get
            If _HostVM Is Nothing Then Return TryFindHostVM()
            Return _HostVM
        End Get
        Set(ByVal value As ViewModelBase)
            _HostVM = value
        End Set
    End Property
    ''' <summary>
    ''' The search climbs until an ancestor has an assigned HostVM or the root is reached. With root
    ''' A, child B and grandchild C and nothing assigned, C gets B's HostVM, which gets A's HostVM,
    ''' which is A itself. If B.HostVM were assigned X, C would get X.
    ''' </summary>
    Private Function TryFindHostVM() As ViewModelBase
        If ParentVM IsNot Nothing Then
            Dim HostVM = ParentVM.HostVM
            If HostVM IsNot Nothing Then Return HostVM
            Return ParentVM
        End If
        Return Me
    End Function

    Public ReadOnly Property HasChanged As Boolean
    '! set just before Object has been modified (checked within Code) defered signal to the UI
    Protected Overridable Function _BumpChange() As Task(Of Boolean)
        Return Task.FromResult(True)
    End Function
    Protected Async Sub BumpChange()
        _HasChanged = Not _HasChanged
        Await _BumpChange()
        Await DisplayName.LoadAsync()
        RaisePropertyChanged("HasChanged")
    End Sub

    Private _DisplayMode As DisplayModes = DisplayModes.Auto
    ''' <summary>
    ''' _CanDisplayModeChange can veto a change; _OnDisplayModeChanged runs only when the value
    ''' actually differs, because Set returns False for an equal value.
    ''' </summary>
    Public Property DisplayMode As DisplayModes
        Get
            Return _DisplayMode
        End Get
        Set(ByVal value As DisplayModes)
            If _CanDisplayModeChange(value) Then
                If [Set](Function() DisplayMode, _DisplayMode, value) Then
                    _OnDisplayModeChanged(value)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Marks the view model busy and returns the busy object's pending interaction; it does not
    ''' clear the busy state, so the caller must call NotBusy afterwards.
    ''' </summary>
    Public Function WaitForInteraction(ByVal busyObject As BusyViewBase) As Task(Of InteractionChoices.InteractionChoice)
        SetBusy(busyObject)
        Return Me.BusyObject.GetInteractionResultAsync
    End Function
    ''' <summary>
    ''' Disposing the returned BusyBlocker calls NotBusy. With a callback, it receives the chosen
    ''' result, or Nothing when the interaction task did not complete normally.
    ''' </summary>
    Public Function AsyncInteraction(ByVal busyObject As BusyViewBase, Optional ByVal callback As Action(Of InteractionChoices.InteractionChoice) = Nothing) As BusyBlocker
        If callback Is Nothing Then Return New BusyBlocker(Me, busyObject)
        Return New BusyBlocker(Me, busyObject, callback)
    End Function
    ''' <summary>
    ''' No effect when nothing is busy; any exception while resetting is swallowed so cleanup cannot
    ''' fail.
    ''' </summary>
    Public Sub NotBusy()
        Try
            If BusyObject IsNot Nothing Then
                BusyObject.IsBusy = False
                BusyObject = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' busyObject must not be Nothing. A previous busy object is replaced without its IsBusy being
    ''' reset.
    ''' </summary>
    Public Sub SetBusy(ByVal busyObject As BusyViewBase)
        Me.BusyObject = busyObject
        Me.BusyObject.IsBusy = True
    End Sub
    Private _BusyObject As BusyViewBase
    Public Property BusyObject As BusyViewBase
        Get
            Return _BusyObject
        End Get
        Set(ByVal value As BusyViewBase)
            [Set](Function() BusyObject, _BusyObject, value)
        End Set
    End Property

    ''' <summary>
    ''' Walks ParentVM the same way as FindParent.
    ''' </summary>
    Public Function TryGetParent(Of T As ViewModelBase)() As T
        If ParentVM IsNot Nothing Then
            If TypeOf ParentVM Is T Then
                Return ParentVM
            Else
                Return ParentVM.TryGetParent(Of T)
            End If
        End If
        Return Nothing
    End Function

    Private Sub AssignDescriptor(ByVal desc As ViewModelDescriptorBase)
        _FromDescriptor = desc
        DesiredWidth = desc.DesiredWidth
    End Sub

    Public Overridable ReadOnly Property EvaluatedCondition As ObservableValueBase
        Get
            Return StaticValue.True
        End Get
    End Property
    Private _WorkspaceContext As WorkspaceContext
    ''' <summary>
    ''' Created on first read with False when none was assigned. The setter raises Rights, because
    ''' Rights is computed from this context.
    ''' </summary>
    Public Property WorkspaceContext As WorkspaceContext
        Get
            If _WorkspaceContext Is Nothing Then
                _WorkspaceContext = New WorkspaceContext(False)
            End If
            Return _WorkspaceContext
        End Get
        Set(value As WorkspaceContext)
            _WorkspaceContext = value
            RaisePropertyChanged(NameOf(Rights))
        End Set
    End Property

    Public ReadOnly Property Rights As ViewModelRights
        Get
            Return _GetRights(WorkspaceContext)
        End Get
    End Property

    Public Overridable Function _GetRights(ByVal viewContext As WorkspaceContext) As ViewModelRights
        Return ViewModelRights.All
    End Function

    Public Overridable Function _CanDisplayModeChange(ByVal newDisplayMode As DisplayModes) As Boolean
        Return True
    End Function

    Public Overridable Sub _OnDisplayModeChanged(ByVal newDisplayMode As DisplayModes)

    End Sub

    Protected _StaticDisplayName As String = ""
    ''' <summary>
    ''' Sources are tried in order: a non-empty static name, then a non-empty descriptor label, then
    ''' "#" followed by ToString.
    ''' </summary>
    Protected Overridable Function _GetDisplayName() As Task(Of String)
        If _StaticDisplayName <> "" Then
            Return Task.FromResult(_StaticDisplayName)
        End If

        If FromDescriptor IsNot Nothing AndAlso FromDescriptor.Label <> "" Then Return Task.FromResult(FromDescriptor.Label)
        Return Task.FromResult(String.Format("#{0}", ToString))
    End Function
    ''' <summary>
    ''' Starts with the value "" and loads through the owner's _GetDisplayName; BumpChange calls
    ''' LoadAsync to reload it. If the name task fails, r.Result rethrows its exception inside the
    ''' continuation.
    ''' </summary>
    Public Class ObservableDisplayName
        Inherits ObservableValueBase(Of String)

        Private _Source As ViewModelBase

        Sub New(ByVal source As ViewModelBase)
            MyBase.New(True, "")
            _Source = source
        End Sub

        Protected Overrides Function _GetValueAsync() As Task(Of Result(Of String))
            Dim nameTask = _Source._GetDisplayName()
            Return nameTask.ContinueWith(Function(r) Result(Of String).FromValue(r.Result))
        End Function
    End Class
    Private _DisplayName As New ObservableDisplayName(Me)

    Public ReadOnly Property DisplayIcon As String
        Get
            Return _GetDisplayIcon()
        End Get
    End Property

    Protected Overridable Function _GetBackgroundColor() As String
        Return "#FFFFFFFF"
    End Function

    ''' <summary>
    ''' The descriptor's icon wins when it is non-empty; otherwise the fixed default is used.
    ''' </summary>
    Protected Overridable Function _GetDisplayIcon() As String
        If FromDescriptor IsNot Nothing AndAlso FromDescriptor.IconName <> "" Then Return FromDescriptor.IconName
        Return "mdi-solid"
    End Function
    Public ReadOnly Property DisplayName As ObservableDisplayName
        Get
            Return _DisplayName
        End Get
    End Property

    Private _IsSelected As Boolean
    Public Property IsSelected As Boolean Implements ISelectableItem.IsSelected
        Get
            Return _IsSelected
        End Get
        Set(ByVal value As Boolean)
            ' The message is sent only when the value actually changes; SelectorBase relies on it
            ' to refresh its counts.
            If [Set](Function() IsSelected, _IsSelected, value) Then ViewModelStateChangedMessage.Send(Me, ViewModelStateChangedMessage.ChangedStates.IsSelectedChanged)
        End Set
    End Property

    Private _IsInForeground As Boolean
    Public Property IsInForeground As Boolean
        Get
            Return _IsInForeground
        End Get
        Set(ByVal value As Boolean)
            [Set](Function() IsInForeground, _IsInForeground, value)
        End Set
    End Property
    '! set from UI when the Item becomes "visible" to the User / Passed Sequentially
    Public ReadOnly Property DisplayStyle As SubObjectDisplayStyles
        Get
            Return _GetDisplayStyle()
        End Get
    End Property
    Protected Overridable Function _GetDisplayStyle() As SubObjectDisplayStyles
        Return SubObjectDisplayStyles.DefaultStyle
    End Function

    Public Overridable ReadOnly Property CanClose As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Defaults to CanClose; override this for checks that must await something.
    ''' </summary>
    Public Overridable Function CanCloseAsync() As Task(Of Boolean)
        Return Task.FromResult(CanClose)
    End Function
    Private _IsDirty As Boolean = False
    Public Overridable Property IsDirty As Boolean '! set when Data had been changed by the User
        Get
            Return _IsDirty
        End Get
        Set(ByVal value As Boolean)
            ' Like IsSelected, the message is sent only on a real change, and it carries
            ' IsDirtyChanged.
            If [Set]("IsDirty", _IsDirty, value) Then ViewModelStateChangedMessage.Send(Me, ViewModelStateChangedMessage.ChangedStates.IsDirtyChanged)
        End Set
    End Property
    Public Overridable Sub CommitDelete()
        Throw New NotImplementedException
    End Sub

    ''' <summary>
    ''' Scores 1 when this node's display name matches; otherwise it returns the sum of the
    ''' children's scores. With no match here and two children that each match, the score is 2.
    ''' DisplayName.Value is "" until the name has loaded.
    ''' </summary>
    Protected Overridable Function Match(ByVal pattern As SearchPattern) As Double
        If pattern.MatchUserText(DisplayName.Value) Then Return 1
        Return CurrentChildren.Select(Function(Child) Child.Match(pattern)).Sum
    End Function
    Public Function Matches(ByVal pattern As SearchPattern) As Double Implements IFindable.Matches
        Return Match(pattern)
    End Function

    Protected Overridable Function _GetCustomViewTemplateName() As String
        Return ""
    End Function
    Protected Overridable Function _GetCustomEditTemplateName() As String
        Return ""
    End Function

    ''' <summary>
    ''' A non-empty template name from the descriptor takes precedence over the subclass hook.
    ''' </summary>
    Public ReadOnly Property CustomViewTemplate As String
        Get
            If FromDescriptor IsNot Nothing AndAlso FromDescriptor.ViewTemplateName <> "" Then Return FromDescriptor.ViewTemplateName
            Return _GetCustomViewTemplateName()
        End Get
    End Property

    Public ReadOnly Property CustomEditTemplate As String
        Get
            If FromDescriptor IsNot Nothing AndAlso FromDescriptor.EditTemplateName <> "" Then Return FromDescriptor.EditTemplateName
            Return _GetCustomEditTemplateName()
        End Get
    End Property

    ''' <summary>
    ''' Only its ID is used here, in the ViewModelClosed message sent by OnClosed.
    ''' </summary>
    Public Property Container As IViewModelContainer

    ''' <summary>
    ''' TryCast turns anything that is not a view model into Nothing, which compares unequal.
    ''' Otherwise only IDs are compared, so instances of different types with the same ID are equal.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Try
            Return Equals_ViewModelBase(TryCast(obj, ViewModelBase))
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function Equals_ViewModelBase(other As ViewModelBase) As Boolean Implements IEquatable(Of ViewModelBase).Equals
        Return other IsNot Nothing AndAlso other.ID = ID
    End Function

    ''' <summary>
    ''' Consistent with Equals because both use only ID.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return ID.GetHashCode
    End Function

    Public MustOverride Sub _GetConfirmation(subject As Object, callback As IConfirmer.ConfirmationCallback)

    Public Sub GetConfirmation(subject As Object, callback As IConfirmer.ConfirmationCallback) Implements IConfirmer.GetConfirmation
        _GetConfirmation(subject, callback)
    End Sub

    ''' <summary>
    ''' The actions run in list order during the first Dispose call.
    ''' </summary>
    Public Property DisposeActions As New List(Of Action)
    Protected Overridable Sub _Dispose()
    End Sub
    Private disposedValue As Boolean

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Safe to call more than once. The cleanup hook and the DisposeActions run only once and
        ' only when disposing is True.
        If Not disposedValue Then
            If disposing Then
                log.debug($"Disposing {DisplayName.Value}")
                _Dispose()
                For Each disposeAction In DisposeActions
                    disposeAction.Invoke()
                Next
            End If

            disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in 'Dispose(disposing As Boolean)' method
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' An object that is not a view model becomes Nothing and compares as equal, giving 0.
    ''' </summary>
    Function CompareToGeneric(obj As Object) As Integer Implements IComparable.CompareTo
        Try
            Return CompareTo(TryCast(obj, ViewModelBase))
        Catch ex As Exception
            log.Warn(ex, "While Comparing")
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Sort For DisplayName
    ''' </summary>
    ''' <param name="other"></param>
    ''' <returns></returns>
    Public Function CompareTo(other As ViewModelBase) As Integer Implements IComparable(Of ViewModelBase).CompareTo
        ' Ordering is delegated to the display name objects; a Nothing argument or any exception
        ' is treated as equal and gives 0.
        Try
            If other Is Nothing Then Return 0
            Return DisplayName.CompareTo(other.DisplayName)
        Catch ex As Exception
            log.Warn(ex, "While Comparing")
        End Try
        Return 0
    End Function

    Protected Overridable Function _UndoChanges() As Boolean
        Return True
    End Function

    Public Function UndoChanges() As Boolean Implements IUndoable.UndoChanges
        Return _UndoChanges()
    End Function

    Private _IsPreloaded As Integer = 0
    ''' <summary>
    ''' The count is this node's _PreloadAsync result plus every child's count, so a leaf returning
    ''' 1 with two leaf children gives 3. The result is cached, and later calls return it unless
    ''' force is set; a cached 0 counts as not loaded and runs again. A failing child is logged and
    ''' skipped. Any other failure returns -1 and leaves the cache unchanged.
    ''' </summary>
    Public Async Function PreloadAsync(Optional ByVal force As Boolean = False) As Task(Of Integer) Implements IPreloadable.PreloadAsync
        Try
            If _IsPreloaded = 0 Or force Then
                Dim res = Await _PreloadAsync()
                For Each item In Children
                    Try
                        res += Await item.PreloadAsync(force)
                    Catch ex As Exception
                        log.Warn(ex, "While Preloading Child Element")
                    End Try
                Next
                _IsPreloaded = res
            End If
            Return _IsPreloaded
        Catch ex As Exception
            log.Warn(ex, "While Preloading")
        End Try
        Return -1
    End Function
    ''' <summary>
    ''' The default of 1 per node makes PreloadAsync count the nodes in the subtree.
    ''' </summary>
    Protected Overridable Function _PreloadAsync() As Task(Of Integer)
        Return Task.FromResult(1)
    End Function

    ''' <summary>
    ''' The base throws; subclasses that take part in XML export must override it.
    ''' </summary>
    Public Overridable Function GetXElements(options As XMLExportOptions) As IEnumerable(Of XElement)
        Throw New NotImplementedException
    End Function

End Class
End Namespace
