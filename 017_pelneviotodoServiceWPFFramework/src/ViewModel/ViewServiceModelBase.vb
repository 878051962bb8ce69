' Turns definition objects into a tree of WPF view models and lets each model find the others in
' that tree by path. A shared factory maps each definition type to a view model type. The generic
' class creates children from a definition's items, sizes and templates them, and evaluates their
' display conditions. Children are found by comparing a path string, and the search falls back to
' the root object. Each model lazily builds a collection view over its children, sorted by Index
' and live-filtered on each child's evaluated condition; these views can be registered recursively
' with a search service.
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.Common
Imports System.Windows
Imports System.Windows.Data
Imports System.ComponentModel
Imports pelnevio.Common.Logging
Imports pelnevio.todoService.Common.Enumerations
Imports pelnevio.todoService.Enumerations
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.ViewModel
Imports System.Xml.Linq


Namespace ViewModel

    Public MustInherit Class ViewServiceModelBase
        Inherits ConfirmableViewModelBase
        Implements IPathProvider(Of String)

        Private Shared log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)


        ''' <summary>
        ''' Built on first access and then shared by every instance. CreateChild passes the
        ''' definition's runtime type, so the registration for that type decides which view model
        ''' class a child becomes.
        ''' </summary>
        Shared ReadOnly Property ViewChildFactory() As TypeFactory(Of ViewModelBase)
            Get
                If _ViewChildFactory Is Nothing Then
                    _ViewChildFactory = New TypeFactory(Of ViewModelBase)
                    With _ViewChildFactory
                        .Register(GetType(DefinitionFieldBase), GetType(ViewServiceProperty), True)
                        .Register(GetType(DefinitionSubObject), GetType(ViewServiceSubObjects), True)
                        .Register(GetType(DefinitionContentGroup), GetType(ViewServiceContentGroup), True)
                    End With
                End If
                Return _ViewChildFactory
            End Get
        End Property
        Private Shared Property _ViewChildFactory() As TypeFactory(Of ViewModelBase)

        ''' <summary>
        ''' The definition this model shows (BaseDefinition).
        ''' </summary>
        Public MustOverride Function _GetDefinition() As DefinitionBase

        ''' <summary>
        ''' This model's segment of its path (GetPathSegment).
        ''' </summary>
        Protected MustOverride Function _PathSegment() As String

#Region "IPatHProvider"
        ''' <summary>
        ''' Each model supplies only its own segment; the generic subclass returns "." followed by
        ''' the definition ID, and FallbackViewModel returns "".
        ''' </summary>
        Public Function GetPathSegment() As String Implements IPathProvider(Of String).GetPathSegment
            Return _PathSegment()
        End Function

        ''' <summary>
        ''' A parent that is not a ViewServiceModelBase, or no parent at all, yields Nothing and so
        ''' ends the chain the path helper walks.
        ''' </summary>
        Public Function PathParent() As IPathProvider(Of String) Implements IPathProvider(Of String).PathParent
            Return TryCast(ParentVM, ViewServiceModelBase)
        End Function
#End Region

#Region "Properties"
        ''' <summary>
        ''' Returns PathTo(Of ViewServiceObjectBase)()
        ''' </summary>
        Public ReadOnly Property SubPath() As String
            Get
                ' A PathExceededException makes the sub-path "", so GetChildBySubPath("") can
                ' match such models.
                Try
                    Return TodoServiceLocator.PathHelper.GetPathTo(Of ViewServiceObjectBase)(Me)
                Catch ex As PathHelperBase(Of String).PathExceededException
                    Return ""
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Returns TodoServiceLocator.PathHelper.GetPathToRoot(Me)
        ''' </summary>
        Public ReadOnly Property Path() As String
            Get
                Return TodoServiceLocator.PathHelper.GetPathToRoot(Me)
            End Get
        End Property

#Region "PresentationMode"

        Public ReadOnly Property PresentationMode() As ItemContainerPresentationModes
            Get
                Return _PresentationMode
            End Get
        End Property
        ''' <summary>
        ''' Starts at 0 and is set only through this protected field by subclasses, since the
        ''' property has no setter.
        ''' </summary>
        Protected _PresentationMode As ItemContainerPresentationModes = 0

#End Region


        ''' <summary>
        ''' Returns Me.GetChild(Of ViewServiceSubObjects)(path)
        ''' </summary>
        Default Public Overloads ReadOnly Property SubObjects(ByVal path As String) As ViewServiceSubObjects
            Get
                ' As the default property, model("x") returns the ViewServiceSubObjects child
                ' found for "x". If no child is found, or the one found has another type, it
                ' returns Nothing.
                Return GetChild(Of ViewServiceSubObjects)(path)
            End Get
        End Property

        Public ReadOnly Property BaseDefinition() As DefinitionBase
            Get
                Return _GetDefinition()
            End Get
        End Property

        ''' <summary>
        ''' Returns Me.GetChild(Of ViewServiceProperty)(path)
        ''' </summary>
        Public ReadOnly Property [Property](ByVal path As String) As ViewServiceProperty
            Get
                Return GetChild(Of ViewServiceProperty)(path)
            End Get
        End Property

        ''' <summary>
        ''' ServiceValue of GetChild(Of ViewServiceProperty)(path) or "Nothing" if it is Nothing
        ''' </summary>
        Public ReadOnly Property PropertyValue(ByVal path As String) As ObservableValueBase
            Get
                ' The lookup goes through MyChild, so a path not found among this model's children
                ' is also tried on the root object.
                Dim c As ViewServiceProperty = GetChild(Of ViewServiceProperty)(path)
                If c IsNot Nothing Then
                    Return c.ServiceValue
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Gibt das Child mit dem enstprechenden Pfad zurück. Falls es nicht existieren sollte, wird es durch das Root-Objekt zurückgegeben.
        ''' </summary>
        Protected Overridable Function MyChild(ByVal path As String) As ViewServiceModelBase
            ' Looks among this model's own children first and defers to the root object's MyChild
            ' with the same path only when that finds nothing.
            Dim c As ViewServiceModelBase

            c = GetChildBySubPath(path)
            If c IsNot Nothing Then
                Return c
            End If

            Return RootObject.MyChild(path)
        End Function

        ''' <summary>
        ''' Versucht ein Child zu finden, das mit dem Path aufgerufen werden kann und den angegebene Typ hat.
        ''' </summary>
        Protected Overridable Function GetChild(Of T As ViewServiceModelBase)(ByVal path As String) As T
            ' A child found under the path but of a different type is treated as not found, so
            ' callers cannot tell a missing child from a mistyped one.
            Dim c As ViewServiceModelBase = MyChild(path)
            If c IsNot Nothing AndAlso TypeOf c Is T Then
                Return CType(c, T)
            End If
            Return Nothing
        End Function

#End Region

#Region "Functions"

        Public Overrides Sub _OnDisplayModeChanged(newDisplayMode As DisplayModes)
            ' Pushes the new mode to every current child; the generic subclass changes ItemSize
            ' before calling this.
            For Each c In CurrentChildren()
                c.DisplayMode = newDisplayMode
            Next
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Returns _RootObject or Me if it is a ViewServiceObject
        ''' </summary>
        Public ReadOnly Property RootObject() As ViewServiceObject
            Get
                ' An explicitly given root wins. Otherwise a model that is itself a
                ' ViewServiceObject is its own root. Any other model logs a warning and gets
                ' Nothing.
                If _RootObject IsNot Nothing Then Return _RootObject
                If TypeOf Me Is ViewServiceObject Then Return CType(Me, ViewServiceObject)

                log.Warn("RootObject is Missing")

                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' Set once by the constructor; may be Nothing, as FallbackViewModel passes Nothing.
        ''' </summary>
        Protected _RootObject As ViewServiceObject

        Public ReadOnly Property ChildView() As ViewServiceModelCollectionViewSourceBase
            Get
                ' Created on first access through the overridable GetChildView and then reused, so
                ' an override takes effect only if it runs before the first read.
                If _ChildView Is Nothing Then
                    _ChildView = GetChildView()
                End If
                Return _ChildView
            End Get
        End Property
        Private _ChildView As ViewServiceModelCollectionViewSourceBase

#End Region

#Region "Functions"


        Protected Overridable Function GetChildView() As ViewServiceModelCollectionViewSourceBase
            Return New ViewServiceModelCollectionViewSource(Me)
        End Function

        ''' <summary>
        ''' Registriert die ChildView und die ChildViews aller Children im angegebenen SearchService
        ''' </summary>
        ''' <param name="service"></param>
        Friend Sub RegisterSearchService(service As pelnevio.Common.Utilities.ISearchService)
            ' Registers this model's child view and then recurses into every child that is itself
            ' a ViewServiceModelBase, so a call on the root covers the whole subtree of such
            ' models.
            service.Register(ChildView)

            For Each c In CurrentChildren()
                If TypeOf c Is ViewServiceModelBase Then
                    CType(c, ViewServiceModelBase).RegisterSearchService(service)
                End If
            Next
        End Sub


        Protected Function GetChildBySubPath(path As String) As ViewServiceModelBase
            ' Compares each candidate's SubPath, which is computed anew through the path helper on
            ' every comparison.
            Return FindChildByPredicate(Of ViewServiceModelBase)(Function(v) v.SubPath = path)
        End Function


        Protected Function GetChildByPath(path As String) As ViewServiceModelBase
            ' Like GetChildBySubPath but compares the full path to the root, so the path given
            ' must start from the root.
            Return FindChildByPredicate(Of ViewServiceModelBase)(Function(v) v.Path = path)
        End Function


        Protected Overridable Sub OnModelChanged(firstTime As Boolean)
            ' The For Each loop variable is typed as ViewServiceModelBase, so every current child
            ' must be one; any other child type makes the loop conversion throw.
            For Each c As ViewServiceModelBase In Me.CurrentChildren
                c.OnModelChanged(firstTime)
            Next
        End Sub
#End Region

        Class ViewServiceModelCollectionViewSource
            Inherits ViewServiceModelCollectionViewSourceBase(Of ViewServiceModelBase)

            Public Sub New(ByVal ViewServiceModelBase As ViewServiceModelBase)
                MyBase.New(ViewServiceModelBase)
            End Sub
        End Class

        Public Class ViewUpdateMessage
            Public Shared Sub Send(ByVal token As String)
                ' Only recipients registered on the Messenger for ViewUpdateMessage with the same
                ' token receive it.
                WPFServiceLocator.Messenger.Send(Of ViewUpdateMessage)(New ViewUpdateMessage, token)
            End Sub

        End Class

        ''' <summary>
        ''' The descriptor goes to the base class. The root is kept for RootObject, CreateChild, and
        ''' the model generator script.
        ''' </summary>
        Public Sub New(ByVal root As ViewServiceObject, ByVal desc As ViewModelDescriptorBase)
            MyBase.New(desc)
            Me._RootObject = root
        End Sub


        Private Sub RefreshView()
            ' Skips the refresh when there are no children. Otherwise it reads ChildView, which
            ' builds the view if needed, and casts it to CollectionViewSource to refresh its View.
            If Me.ChildCount > 0 Then CType(ChildView, CollectionViewSource).View.Refresh()
        End Sub

        Public Property HasProblems() As Boolean
            Get
                Return Me._HasProblems
            End Get
            Set(ByVal value As Boolean)
                If Me.[Set](Function() Me.HasProblems, Me._HasProblems, value) Then
                    ' A change of this flag to True also sets the root's flag to True, and a
                    ' change back to False leaves the root's flag as it is. On the root
                    ' itself the inner set finds the value already True and returns False, so the
                    ' setter does not recurse.
                    If value Then Me.RootObject.HasProblems = True
                End If
            End Set
        End Property
        Private _HasProblems As Boolean = False
    End Class

    Public Class FallbackViewModel
        Inherits ViewServiceModelBase

        ''' <summary>
        ''' Private so that the shared Fallback property is the only way to obtain an instance.
        ''' </summary>
        Private Sub New()
            ' No root and no descriptor, so RootObject on this model logs a warning and returns
            ' Nothing.
            MyBase.New(Nothing, Nothing)
        End Sub

        Public Shared ReadOnly Property Fallback() As ViewServiceModelBase
            Get
                ' Created once on first access and reused as a placeholder model with no
                ' definition and an empty path segment.
                If _Fallback Is Nothing Then
                    _Fallback = New FallbackViewModel
                End If
                Return _Fallback
            End Get
        End Property

        Private Shared _Fallback As ViewServiceModelBase

        Public Overrides Function _GetDefinition() As DefinitionBase
            Return Nothing
        End Function

        Protected Overrides Function _PathSegment() As String
            Return ""
        End Function
    End Class

    Public Class ViewServiceModelBase(Of TDefinition As {DefinitionBase})
        Inherits ViewServiceModelBase
        Implements IUserTemplateProvider
        Implements IDefinitionProvider(Of TDefinition)


        Private Shared log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)

        ''' <summary>
        ''' While Definition is Nothing, each read returns a new static "Nicht bereit" value and
        ''' caches nothing. The first read after a definition exists caches a live value that
        ''' follows Definition.Label.
        ''' </summary>
        Public ReadOnly Property DisplayLabel() As ObservableValueBase(Of String)
            Get
                If _DisplayLabel Is Nothing Then
                    If Me.Definition IsNot Nothing Then
                        _DisplayLabel = New ObservableValueLambda(Of String)(Function() Me.Definition.Label)
                    Else
                        Return New StaticValue(Of String)("Nicht bereit")
                    End If
                End If
                Return _DisplayLabel
            End Get
        End Property
        Private _DisplayLabel As ObservableValueBase(Of String)

        Public ReadOnly Property Definition() As TDefinition Implements IDefinitionProvider(Of TDefinition).Definition
            Get
                Return _Definition
            End Get
        End Property
        Protected _Definition As TDefinition

        Protected Overrides Function _GetIndex() As Integer
            ' OrderIndex is a string. "3" gives 3, while "" or "abc" gives 0. Children without a
            ' usable index therefore all sort together at 0 in the "Index"-sorted child view.
            If Me.Definition.OrderIndex <> "" Then
                Dim i As Integer = 0
                If Integer.TryParse(Me.Definition.OrderIndex, i) Then
                    Return i
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        End Function

        Public Overrides Function _GetDefinition() As DefinitionBase
            Return Definition
        End Function

        Protected Overrides Function _GetDisplayIcon() As String
            ' Definition must derive from AnyResourceBase, otherwise CType throws
            ' InvalidCastException.
            Return CType(Definition, AnyResourceBase).MDI_Icon
        End Function

        Protected Overrides Function _PathSegment() As String
            ' For a definition whose ID is "Name", the segment is ".Name".
            Return "." & Me.Definition.ID
        End Function

        Public Sub New(ByVal displayContext As WorkspaceContext, ByVal definition As TDefinition, ByVal root As ViewServiceObject, ByVal desc As ViewModelDescriptorBase)
            MyBase.New(root, desc)
            Me._Definition = definition
            ' ItemSize starts from the definition's view size; _OnDisplayModeChanged later
            ' switches it between ItemSize and EditItemSize.
            Me._ItemSize = _Definition.ItemSize
        End Sub

        Protected Function CreateChild(ByVal definition As DefinitionBase, counter As IntCounter) As ViewModelBase
            Dim child As ViewModelBase
            Try

                ' Writes the counter value back into the definition itself, so the order index
                ' stays on the definition after this call.
                If definition.OrderIndex = "" Then
                    definition.OrderIndex = counter.GetNext.ToString
                End If

                ' The factory chooses the view model class by the definition's runtime type and
                ' receives the workspace context, the definition, and the root object.
                child = ViewChildFactory.CreateNew(definition.GetType, WorkspaceContext, definition, RootObject)

                Return child
            Catch ex As Exception
                ' Any failure is logged with the definition's type name and turns into Nothing, so
                ' callers must expect Nothing entries among the children.
                log.Error(ex, "Could not make ViewChild from Definition {0}", Function() New Object() {definition.GetType.FullName})
                Return Nothing
            End Try
        End Function

        Protected Function GetViewChildrenFromDefinitionItems(ByVal source As DefinitionWithItems) As IEnumerable(Of ViewModelBase)
            ' One counter is shared by all items of a single call. For items whose OrderIndex is
            ' "", "5", "", only the first and third draw a number.
            Dim counter = New IntCounter(1, 1)
            ' Select is deferred, so each enumeration of the result creates new child instances.
            ' Only the first enumeration assigns order indexes, because afterwards none are empty.
            Return source.Items.Select(Function(childDefinition) CreateChild(childDefinition, counter))
        End Function


        Public Overrides Sub _OnDisplayModeChanged(newDisplayMode As DisplayModes)
            ' Edit and Auto use EditItemSize, and Filter uses ItemSize. Any other mode leaves
            ' ItemSize unchanged.
            If newDisplayMode = DisplayModes.Edit Or newDisplayMode = DisplayModes.Auto Then
                Me.ItemSize = Definition.EditItemSize
            ElseIf newDisplayMode = DisplayModes.Filter Then
                Me.ItemSize = Definition.ItemSize
            End If

            ' Called after resizing so that children receive the new mode only once this model has
            ' its new size.
            MyBase._OnDisplayModeChanged(newDisplayMode)
        End Sub

        Protected ReadOnly Property DisplayNameHolder() As DisplayName
            Get
                ' Built once from Definition.DisplayName and then reused, so later changes to the
                ' definition's DisplayName are not picked up.
                If _DisplayNameHolder Is Nothing Then _DisplayNameHolder = New DisplayName(Definition.DisplayName)
                Return Me._DisplayNameHolder
            End Get
        End Property
        Private _DisplayNameHolder As DisplayName

        Public ReadOnly Property EditTemplate() As DataTemplate Implements IUserTemplateProvider.EditTemplate
            Get
                If _EditTemplate Is Nothing Then
                    ' A template name on the descriptor takes precedence over the definition's
                    ' custom edit template. A lookup that returns Nothing is retried on the next
                    ' read, because only a non-Nothing result is cached.
                    If FromDescriptor IsNot Nothing AndAlso FromDescriptor.EditTemplateName <> "" Then
                        _EditTemplate = WPFServiceLocator.ClientEnvironment.Templates.Resource.GetResource(Of DataTemplate)(FromDescriptor.EditTemplateName)
                    Else
                        _EditTemplate = WPFServiceLocator.ClientEnvironment.Templates.Resource.GetTemplate(CustomEditTemplate)
                    End If
                End If

                Return _EditTemplate
            End Get
        End Property
        Private _EditTemplate As DataTemplate

        Public ReadOnly Property ViewTemplate() As DataTemplate Implements IUserTemplateProvider.ViewTemplate
            Get
                If _ViewTemplate Is Nothing Then
                    ' Cached like EditTemplate, but it always uses the custom view template name
                    ' and ignores the descriptor.
                    _ViewTemplate = WPFServiceLocator.ClientEnvironment.Templates.Resource.GetResource(Of DataTemplate)(CustomViewTemplate)
                End If

                Return _ViewTemplate
            End Get
        End Property
        Private _ViewTemplate As DataTemplate

        Friend Overridable Function GetDisplayNameAsync() As Task(Of String)
            ' Overridable. The default completes at once with the definition's label.
            Return Task.FromResult(Me.Definition.Label)
        End Function

        Protected Overrides Function _GetDisplayName() As Task(Of String)
            Return GetDisplayNameAsync()
        End Function

        Protected Overrides Function _GetCustomViewTemplateName() As String
            Return Definition.CustomViewTemplate
        End Function


        Protected Overrides Function _GetCustomEditTemplateName() As String
            Return Definition.CustomEditTemplate
        End Function

        Public ReadOnly Property ModelAsync() As AsyncValue(Of Object)
            Get
                If _ModelAsync Is Nothing Then
                    ' Wraps GetModelAsync, so the script runs through this AsyncValue rather than
                    ' when the property is first read.
                    _ModelAsync = New AsyncValue(Of Object)(AddressOf GetModelAsync)
                End If
                Return _ModelAsync
            End Get
        End Property
        Private _ModelAsync As AsyncValue(Of Object)

        Protected Async Function GetModelAsync() As Task(Of Object)
            ' An empty generator name means no model and no script call. Otherwise the script
            ' engine is called with the generator name and the root object.
            If Definition.ViewModelGenerator = "" Then Return Nothing

            Return Await WPFServiceLocator.ClientEnvironment.Script.Resource.Engine.CallAsync(Definition.ViewModelGenerator, RootObject)
        End Function

        Public Overrides ReadOnly Property EvaluatedCondition() As ObservableValueBase
            Get
                ' An empty condition always counts as true. Otherwise one evaluator is built over
                ' the nearest ViewServiceObjectBase ancestor and reused.
                If Definition.Condition = "" Then Return StaticValue.True
                Try
                    If _EvaluatedCondition Is Nothing Then _EvaluatedCondition = New ConditionEvaluator(FindParent(Of ViewServiceObjectBase)(), Definition.Condition)
                    Return _EvaluatedCondition
                Catch ex As Exception
                    ' If the evaluator cannot be built, the error is logged and the item counts as
                    ' visible. The field stays Nothing, so the next read tries again.
                    log.Warn(ex, "Error while evaluation Condition for {0}", Function() New Object() {Me.Definition.Label})
                    Return StaticValue.True
                End Try
            End Get
        End Property
        Private _EvaluatedCondition As ObservableValueBase
        Protected Overrides Function _OnReevaluate() As Boolean
            ' Returns whether the truth value differs after the refresh. It is False when the
            ' condition was never evaluated. The refresh runs on a pool thread and is waited for,
            ' so its continuation needs no UI thread.
            If _EvaluatedCondition IsNot Nothing Then
                Dim tmp = Pelnevio.Common.Utilities.Result.IsTrue(_EvaluatedCondition.Value)
                Task.Run(Function() CType(_EvaluatedCondition, ObservableValueBase(Of Object)).RefreshAsync()).Wait()
                ' For example, a condition that was true and is false after the refresh returns
                ' True, which reports that visibility changed.
                Return tmp <> Pelnevio.Common.Utilities.Result.IsTrue(_EvaluatedCondition.Value)
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Subclasses override this to change the export; the default defers to the base class's
        ''' GetXElements.
        ''' </summary>
        Protected Overridable Function _GetXElements(ByVal options As XMLExportOptions) As IEnumerable(Of XElement)
            Return MyBase.GetXElements(options)
        End Function

        Public Overrides Function GetXElements(ByVal options As XMLExportOptions) As System.Collections.Generic.IEnumerable(Of System.Xml.Linq.XElement)
            ' Models whose definition ID the options do not accept export nothing, and
            ' _GetXElements is then not called.
            If Not options.AcceptPath(Me.Definition.ID) Then Return Enumerable.Empty(Of XElement)()

            Return _GetXElements(options)
        End Function

        Public Function GetDefinitionXElement() As XElement
            ' The definition ID becomes the element name, so it must be a valid XML name, or XName
            ' conversion throws.
            Dim e = New XElement(Me.Definition.ID)
            e.SetAttributeValue("Label", Me.Definition.Label)

            Return e
        End Function
    End Class


    ''' <summary>
    ''' Non-generic base class so that ChildView can have one type for every kind of model.
    ''' </summary>
    Public MustInherit Class ViewServiceModelCollectionViewSourceBase
        Inherits SearchableCollectionViewSourceBase(Of ViewServiceModelBase)

    End Class

    Public MustInherit Class ViewServiceModelCollectionViewSourceBase(Of T As ViewServiceModelBase)
        Inherits ViewServiceModelCollectionViewSourceBase

        Protected Sub New(ByVal ViewServiceModelBase As T)
            ' Stored first because _GetSource, which runs at the end of this constructor, reads
            ' it.
            _SourceProvider = ViewServiceModelBase
            ' Children are ordered by their Index property in ascending order.
            SortDescriptions.Add(New SortDescription("Index", System.ComponentModel.ListSortDirection.Ascending))

            IsLiveFilteringRequested = True
            ' With live filtering on this path, a child is filtered again whenever its evaluated
            ' condition value reports a change.
            LiveFilteringProperties.Add("EvaluatedCondition.Value")
            ' Assigned last, after sorting and live filtering are set up. An override of
            ' _GetSource runs inside this base constructor, before the derived class's constructor
            ' body.
            Source = _GetSource()
        End Sub


        Protected Overridable Function _GetSource() As Object
            Return _SourceProvider.Children
        End Function

        Protected Overrides Sub _OnRegister(service As ISearchService)
            ' Registers the child view of each child that is a ViewServiceModelBase, but does not
            ' recurse further itself.
            For Each c In _SourceProvider.CurrentChildren
                If TypeOf c Is ViewServiceModelBase Then
                    service.Register(CType(c, ViewServiceModelBase).ChildView)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Subclasses narrow the filter here; the default accepts every child.
        ''' </summary>
        Protected Overridable Function _Match(ByVal objectToFilter As ViewServiceModelBase) As Task(Of Boolean)
            Return Task.FromResult(True)
        End Function

        Protected NotOverridable Overrides Async Function _CustomMatch(ByVal objectToFilter As ViewServiceModelBase) As Task(Of Boolean)
            ' A child must pass _Match first. Conditions are checked only while EvaluateConditions
            ' is True, and then the child's condition value decides.
            If Await _Match(objectToFilter) = False Then Return False

            If EvaluateConditions = False Then Return True

            Return Pelnevio.Common.Utilities.Result.IsTrue(objectToFilter.EvaluatedCondition.Value)
        End Function

        ''' <summary>
        ''' Setting this to False makes the filter rely on _Match alone, so hidden-condition
        ''' children stay visible.
        ''' </summary>
        Public Property EvaluateConditions As Boolean = True

        ''' <summary>
        ''' Read-only, so it is set only in the constructor and fixes which model's children this
        ''' view shows.
        ''' </summary>
        Protected ReadOnly Property _SourceProvider() As T

    End Class
End Namespace
