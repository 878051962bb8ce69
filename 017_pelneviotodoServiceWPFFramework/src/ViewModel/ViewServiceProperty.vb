' Provides the WPF view models for one field of a JSON-backed object and for one entry in a
' sub-object collection. ViewServiceProperty reads, erases and exports its value by Path through
' the root object's model. It lazily builds an observable value object chosen by a shared type
' factory from the definition's runtime type. It also offers autocomplete and pre-existing value
' lists and runs the definition's change script. ViewServiceSubObject reaches its data through its
' parent collection's path and its own ID, deletes itself through that parent, exports itself as
' an Entry element, and supplies clipboard content as a deep-cloned JObject, deleting itself
' afterwards on Cut.
Imports System.ComponentModel
Imports System.Windows.Input
Imports System.Xml.Linq
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.InteractionChoices
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.DBAccess
Imports pelnevio.todoService.Enumerations
Imports pelnevio.todoService.ViewModel
Imports Newtonsoft.Json.Linq

Namespace ViewModel


    Public Class ViewServiceProperty
        Inherits ViewServiceModelBase(Of DefinitionFieldBase)
        Implements IModelValueGetter

        Public Sub New(displayContext As WorkspaceContext, definition As DefinitionFieldBase, root As ViewServiceObject)
            MyBase.New(displayContext, definition, root, Nothing)
        End Sub

        ''' <summary>
        ''' Scores 1 when the formatted value matches the user text, otherwise 0, and weighted
        ''' multi-choice fields are never matched. With string options, the field is searched only
        ''' if its ID appears in the comma-separated list, with no trimming: for "name,city" an ID
        ''' of "city" proceeds, but for "name, city" the entry is " city" and gives 0.
        ''' </summary>
        Protected Overrides Function Match(pattern As SearchPattern) As Double
            If TypeOf Definition Is DefinitionIntegerMultiWeighted Then Return 0
            If TypeOf pattern.SearchOptions Is StringSearchOptions Then
                If Not (CType(pattern.SearchOptions, StringSearchOptions)).OptionsString.Split(","c).Contains(Definition.ID) Then Return 0
            End If
            If pattern.MatchUserText(ServiceValue.FormattedValue) Then Return 1
            Return 0
        End Function

        Protected Overrides Function _PreloadAsync() As Task(Of Integer)
            ' CType throws InvalidCastException if the value created by the factory does not
            ' implement IPreloadable.
            Return CType(ServiceValue, IPreloadable).PreloadAsync()
        End Function

        ''' <summary>
        ''' Filled on first read of ServiceValue and kept for the life of this view model.
        ''' </summary>
        Private _ServiceValue As ObservableValueBase = Nothing

        Private _CustomCommand As RelayCommand(Of DefinitionCommand) =
            New RelayCommand(Of DefinitionCommand)(AddressOf ExecuteCustomCommand)

        Public ReadOnly Property CustomCommand As ICommand
            Get
                Return _CustomCommand
            End Get
        End Property

        ''' <summary>
        ''' Because this is an Async Sub, the command's Execute returns before the root object has
        ''' finished the user command.
        ''' </summary>
        Private Async Sub ExecuteCustomCommand(obj As DefinitionCommand)
            Await RootObject.ExecuteUserCommandAsync(Me, obj)
        End Sub

        Public ReadOnly Property ServiceValue As ObservableValueBase
            Get
                If _ServiceValue Is Nothing Then
                    ' The factory picks the value class from the runtime type of Definition and
                    ' passes Me as the constructor argument, e.g. a DefinitionDateTime yields a
                    ' ViewServiceValueDate.
                    _ServiceValue = ViewValueFactory.CreateNew(Definition.GetType(), {Me})
                End If

                Return _ServiceValue
            End Get
        End Property

        Public ReadOnly Property IsNull As Boolean
            Get
                ' Asks the root model at this property's Path, not the cached ServiceValue.
                Return RootObject.Model.IsNull(Path)
            End Get
        End Property

        Friend Function GetModelValueGeneric() As Result(Of Object)
            ' The definition calls back into this object and decides which typed read to perform.
            Return Definition.GetModelValueFrom(Me)
        End Function

        Friend Function GetModelValue(Of T)() As Result(Of T) Implements IModelValueGetter.GetModelValue
            ' Result is Empty for a null path, a Nothing value or a failed read. For a value-type
            ' T, a stored 0 is not Nothing and comes back as a value.
            If IsNull Then Return Result(Of T).Empty

            Dim ret As T = Nothing
            Try
                ret = RootObject.Model.GetValue(Of T)(Path)
                If ret Is Nothing Then Return Result(Of T).Empty

                Return Result(Of T).FromValue(ret)


            Catch ex As Exception
                ' The argument array is supplied through a lambda, so it is built only when the
                ' logger formats the message.
                log.Error(ex, "Error trying to Get Value for {0}", Function() New Object() {Definition.DirectPath})
                ' Marks this field as faulty besides returning Empty, so callers can tell a read
                ' error from a true null.
                HasProblems = True
                Return Result(Of T).Empty
            End Try

        End Function

        Friend Function EraseValue() As Boolean
            ' Writes null into the model at Path and passes on the model's success flag.
            Return RootObject.Model.SetValueToNull(Path)
        End Function

        Public ReadOnly Property ViewerType As ViewerTypes
            Get
                Return Definition.DefaultViewerType
            End Get
        End Property

        ''' <summary>
        ''' Shared by all instances; built on the first read of ViewValueFactory.
        ''' </summary>
        Private Shared _ViewValueFactory As TypeFactory(Of ObservableValueBase)

        Public Shared ReadOnly Property ViewValueFactory As TypeFactory(Of ObservableValueBase)
            Get
                If _ViewValueFactory Is Nothing Then
                    _ViewValueFactory = New TypeFactory(Of ObservableValueBase)
                    ' Each Register maps a definition type to the value class that ServiceValue
                    ' creates for fields of that type.
                    With _ViewValueFactory
                        .Register(GetType(DefinitionFieldBase), GetType(ViewServiceValueString), True)
                        .Register(GetType(DefinitionText), GetType(ViewServiceValueString), True)
                        .Register(GetType(DefinitionDateTime), GetType(ViewServiceValueDate), True)
                        .Register(GetType(DefinitionSingularDateRange), GetType(ViewServiceValueIntDateRange), True)
                        .Register(GetType(DefinitionImage), GetType(ViewServiceValueImage), True, "")
                        .Register(GetType(DefinitionIntegerMulti), GetType(ViewServiceValueIntChoiceList), True)
                        .Register(GetType(DefinitionIntegerMultiWeighted), GetType(ViewServiceValueIntChoiceWeightedList), True)
                        .Register(GetType(DefinitionTextMulti), GetType(ViewServiceValueTextChoiceList), True)
                        .Register(GetType(DefinitionObjectReference), GetType(ViewServiceValueObjectReference), True)
                        .Register(GetType(DefinitionSubObjectReference), GetType(ViewServiceValueSubObjectReference), True)
                        .Register(GetType(DefinitionInteger), GetType(ViewServiceValueLong), True)
                        .Register(GetType(DefinitionFloat), GetType(ViewServiceValueDouble), True)


                    End With

                End If

                Return _ViewValueFactory

            End Get
        End Property

        Private Shared log As New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger())

        Private _AutoCompleteValues As ValueCollectorService.ValueCollection(Of String)

        Public ReadOnly Property AutoCompleteValues As ValueCollectorService.ValueCollection(Of String)
            Get
                If _AutoCompleteValues Is Nothing Then
                    ' Lazily fetched once, keyed by the root object's definition ID and this
                    ' field's DirectPath.
                    _AutoCompleteValues = TodoServiceLocator.CustomerDB.ValueCollectorService.GetValueCollection(Of String)(RootObject.Definition.ID, Definition.DirectPath, Nothing, Nothing)
                End If
                Return _AutoCompleteValues
            End Get
        End Property

        Private _PreExistingValues As AsyncValue(Of IEnumerable)

        Public ReadOnly Property PreExistingValues As AsyncValue(Of IEnumerable)
            Get
                If _PreExistingValues Is Nothing Then
                    ' Only text fields get a list: the stored string values for this field with an
                    ' empty entry merged in, sorted case-insensitively with invariant culture,
                    ' e.g. "beta", "Alpha" plus "" give "", "Alpha", "beta". Every other field
                    ' type gets a task whose result is Nothing.
                    If TypeOf Definition Is DefinitionText Then
                        _PreExistingValues = New AsyncValue(Of IEnumerable)(
                            Async Function()
                                Return Await TodoServiceLocator.CustomerDB.ValueCollectorService.GetValues(Of String)(RootObject.Definition.ID, Definition.DirectPath).MergeAsync({""}).SortAsync(StringComparer.InvariantCultureIgnoreCase)
                            End Function)
                    Else
                        _PreExistingValues = New AsyncValue(Of IEnumerable)(Function() Task.FromResult(DirectCast(Nothing, IEnumerable)))
                    End If
                End If

                Return _PreExistingValues
            End Get
        End Property

        Friend Function GetOnChanged(newValue As Object) As Boolean
            ' Returns True at once when there is no script, so no waiting on the async path is
            ' needed.
            If Definition.OnChangedScript = "" Then Return True
            Return GetOnChangedAsnyc(newValue).GetAwaiter().GetResult()

        End Function

        ''' <summary>
        ''' A Boolean script result is used as is; any other result, including Nothing, counts as
        ''' True. If the script throws, the error is logged and False is returned.
        ''' </summary>
        Friend Async Function GetOnChangedAsnyc(newValue As Object) As Task(Of Boolean)
            If Definition.OnChangedScript = "" Then Return True
            Try
                Dim callRes = Await WPFServiceLocator.ClientEnvironment.Script.Resource.Engine.CallAsync(Definition.OnChangedScript, newValue)
                If TypeOf callRes Is Boolean Then Return CBool(callRes)
                Return True
            Catch ex As Exception
                log.Error(ex, "Error while Executing OnChangedScript")
                Return False
            End Try
        End Function

        Protected Overrides Sub OnModelChanged(firstTime As Boolean)
            ' The first model notification is skipped; later ones reload the value through
            ' RestoreAsync without awaiting it.
            If Not firstTime Then
                ServiceValue.RestoreAsync()
            End If
        End Sub

        Public ReadOnly Property EditorType As EditorTypes
            Get
                Return Definition.DefaultEditorType
            End Get
        End Property

        Private _EraseContentCommand As RelayCommand

        Public ReadOnly Property EraseContentCommand As ICommand
            Get
                If _EraseContentCommand Is Nothing Then
                    ' The can-execute check uses IsReadOnly, so the erase button is disabled for
                    ' read-only fields.
                    _EraseContentCommand = New RelayCommand(AddressOf _EraseContent, AddressOf _CanEraseContent)
                End If
                Return _EraseContentCommand
            End Get
        End Property

        Protected Overridable Sub _EraseContent()
            ' IsReadOnly is checked again so a direct call cannot clear a read-only field.
            ' Clearing goes through the value object rather than EraseValue.
            If Not IsReadOnly Then
                ServiceValue.Value = Nothing
            End If
        End Sub

        Protected Overridable Function _CanEraseContent() As Boolean
            Return Not IsReadOnly
        End Function

        Protected Overrides Function _GetXElements(options As XMLExportOptions) As IEnumerable(Of XElement)
            ' Fields whose ID the options reject produce no elements; otherwise one definition
            ' element is returned, holding the value's elements.
            If Not options.AcceptPath(Definition.ID) Then Return Enumerable.Empty(Of XElement)()
            Dim ret = GetDefinitionXElement()
            ret.Add(ServiceValue.GetXElements)
            Return {ret}
        End Function

    End Class

    Public Class ViewServiceSubObject
        Inherits ViewServiceObjectBase
        Implements ICopySource

        ''' <summary>
        ''' Returned by _GetIndex; set from the constructor and writable from anywhere in the
        ''' assembly.
        ''' </summary>
        Friend _Index As Integer
        Private _IsNew As Boolean

        Protected Overrides Function _GetIndex() As Integer
            Return _Index
        End Function

        Public ReadOnly Property IsNew As Boolean
            Get
                Return _IsNew
            End Get
        End Property

        Private _ViewMainRefObjectCommand As RelayCommand(Of Boolean) = New RelayCommand(Of Boolean)(AddressOf ViewMainRefObjectExecute)
        Public ReadOnly Property ViewMainRefObjectCommand As ICommand
            Get
                Return _ViewMainRefObjectCommand
            End Get
        End Property

        ''' <summary>
        ''' Opens the first referenced object. Any failure is silently ignored, such as an empty
        ''' reference list, which makes First throw, or a failed cast.
        ''' </summary>
        Private Sub ViewMainRefObjectExecute(obj As Boolean)
            Try
                FirstMainRefObject.ViewCommand.Execute(obj)
            Catch ex As Exception
            End Try
        End Sub


        ''' <summary>
        ''' The parent must be a ViewServiceSubObjects; its path plus this ID locate the entry's
        ''' JSON. The deep clone keeps the returned data apart from later edits, and any failure
        ''' yields Nothing.
        ''' </summary>
        Public Function GetData() As JObject
            Dim ret As JObject = Nothing
            Try

                Dim parentPath = CType(ParentVM, ViewServiceSubObjects).Path
                Return DirectCast(RootObject.Model.SubObjectData(parentPath, ID).DeepClone(), JObject)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function


        Public Sub New(displayContext As WorkspaceContext, definition As DefinitionObject, id As String, root As ViewServiceObject, index As Integer, desc As ViewModelDescriptorBase, blank As Boolean)
            MyBase.New(displayContext, definition, id, root, desc)
            ' blank marks an entry that is new; a non-empty display name switches the presentation
            ' to Container.
            _IsNew = blank
            If Me.Definition.DisplayName <> "" Then
                _PresentationMode = ItemContainerPresentationModes.Container
            End If
            _Index = index
        End Sub


        Public ReadOnly Property FirstMainRefObject As ViewServiceObject
            Get
                ' Throws if the main reference value is not a sequence of ViewServiceObject or is
                ' empty.
                Return DirectCast(MainRefProperty.ServiceValue.Value, IEnumerable(Of ViewServiceObject)).First()
            End Get
        End Property

        Public ReadOnly Property MainRefProperty As ViewServiceProperty
            Get
                ' Definition must be a DefinitionSubObject or the cast throws; the property is
                ' found by its MainReferenceItemPath.
                Return [Property](CType(Me.Definition, DefinitionSubObject).MainReferenceItemPath)
            End Get
        End Property

        Public ReadOnly Property DeleteCommand As RelayCommand(Of Boolean) = New RelayCommand(Of Boolean)(AddressOf DeleteExecute)
        Private Async Sub DeleteExecute(confirm As Boolean)
            ' With confirm False the entry is deleted at once. OrElse short-circuits, so the
            ' yes/no prompt appears only when confirm is True, and deletion follows only on Yes.
            If Not confirm OrElse (Await RootObject.WaitForInteraction(MessageboxInteractor.YesNo("Möchten Sie diesen Eintrag wirklich löschen?"))).Equals(InteractionChoice.Yes) Then
                DeleteCommit()
            End If
        End Sub

        Private Sub DeleteCommit()
            Try
                ' Removal goes through the parent collection; any exception, including a parent of
                ' another type, is ignored.
                CType(ParentVM, ViewServiceSubObjects).RemoveSubObject(Me)
            Catch ex As Exception
            End Try
        End Sub


        Public Overrides Function GetRootContentGroup() As RootContentGroup
            Return New RootContentGroup(Me)
        End Function


        Private _AsRootView As SubObjectCollectionViewSource
        Public ReadOnly Property AsRootView As SubObjectCollectionViewSource
            Get
                If _AsRootView Is Nothing Then
                    ' Created once and wraps this entry so it can be shown as a root view.
                    _AsRootView = New SubObjectCollectionViewSource(Me)
                End If
                Return _AsRootView
            End Get
        End Property


        Protected Overrides Function _GetXElements(options As XMLExportOptions) As IEnumerable(Of XElement)
            ' Example: an entry with ID "7" exports as an Entry element with attribute Id="7",
            ' holding each child's exported elements in order.
            Dim ret = New XElement("Entry", Children.Select(Function(Child) Child.GetXElements(options)))
            ret.SetAttributeValue("Id", ID)
            Return {ret}
        End Function


        Public ReadOnly Property ClipboardOption As ClipboardContent.ClipboardOptions = ClipboardContent.ClipboardOptions.Both Implements ICopySource.ClipboardOption

        Public Function GetContent(operation As ClipboardOperation.OperationModes) As ClipboardContent Implements ICopySource.GetContent
            Dim ret = New MyClipboardContent(Me)
            If operation = ClipboardOperation.OperationModes.Cut Then
                ' The content is read before the cut removes the entry.
                Dim content = ret.Content
                ' Deletes with confirm False, so a cut entry is removed without asking.
                DeleteExecute(False)
            End If
            Return ret
        End Function

        Public Class SubObjectCollectionViewSource
            Inherits ViewServiceModelCollectionViewSourceBase(Of ViewServiceSubObject)

            Public Sub New(ViewServiceModelBase As ViewServiceSubObject)
                MyBase.New(ViewServiceModelBase)
            End Sub

        End Class


        Public Class MyClipboardContent
            Inherits ClipboardContent(Of JObject)

            Public Function Match(target As ViewServiceSubObjects) As Boolean
                ' A paste target is accepted only when its collection definition ID equals the
                ' source entry's definition ID.
                Return target.Definition.ID = _Source.Definition.ID
            End Function

            Public Sub New(source As ViewServiceSubObject)
                MyBase.New(False)
                ' _GetContent reads through _Source, so it must be set here before any content is
                ' requested.
                _Source = source
            End Sub

            Private _Source As ViewServiceSubObject

            Protected Overrides Function _GetContent() As JObject
                Return _Source.GetData()
            End Function

        End Class
    End Class

End Namespace
