' Value view models for multi-valued properties: plain integer lists, integer choice lists,
' weighted choice lists and references to other service objects. Each class converts between a
' single model value (a number, a weighted pair or an object ID string) and the single view value
' the UI shows. Each also supplies a comparer keyed on that value and formats the whole collection
' as text. The weighted list always shows one entry per definition choice and fills in the first
' weight where the model has none. The object reference class resolves IDs asynchronously through
' the lookup service and offers commands that open mail, Word and table views over the referenced
' objects.
Imports System.Threading.Tasks
Imports System.Windows
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common.Component
Imports pelnevio.todoService.ViewModel

Namespace ViewModel
''' <summary>
''' Integers are both model and view values, so no conversion is needed and only formatting is
''' overridden.
''' </summary>
Public Class ViewServiceValueIntList
    Inherits ViewServiceValueListProxyBaseDirect(Of Integer, Definition.DefinitionIntegerMulti)
    Public Sub New(SourceViewProperty As ViewServiceProperty)
        MyBase.New(SourceViewProperty)
    End Sub
    Public Overrides Function GetFormattedValueFromViewValue(viewValue As ComparableCollection(Of Integer, Integer)) As String
        Return ViewServiceValueHelpers.FormatGenericList(viewValue)
    End Function
End Class

''' <summary>
''' Model values are Long and view values are definition choices; comparison is keyed on Integer.
''' </summary>
Public Class ViewServiceValueIntChoiceList
    Inherits ViewServiceValueListProxyBase(Of Long, DefinitionChoiceBase, Integer, Definition.DefinitionIntegerMulti)

    Public Sub New(SourceViewProperty As ViewServiceProperty)
        MyBase.New(SourceViewProperty, False)
    End Sub

    Public Overrides Function GetSingleModelValueFromViewValue(singleViewValue As DefinitionChoiceBase) As Long
        ' If the choice is null or its ChoiceValue does not parse, a warning is logged and Nothing
        ' is returned, which is 0 for Long.
        Try
            If singleViewValue IsNot Nothing Then
                Return Long.Parse(singleViewValue.ChoiceValue)
            End If
        Catch ex As Exception
            log.Warn(ex, "Parsing Long Value")
        End Try
        Return Nothing
    End Function

    Protected Overrides Function CompareSingleValueTo(value As DefinitionChoiceBase, compareTo As Integer) As Boolean
        Try
            If value IsNot Nothing Then
                ' The comparison parses the choice string, so a choice with ChoiceValue "7"
                ' matches compareTo 7. A parse failure is logged and yields False.
                Return Integer.Parse(value.ChoiceValue) = compareTo
            End If
        Catch ex As Exception
            log.Warn(ex, "Parsing Long Value")
        End Try
        Return False
    End Function

    Public Overrides Function GetSingleViewValueFromSingleModelValue(singleModelValue As Long) As DefinitionChoiceBase
        ' The model number is turned back into text to find its choice, so 3 looks up the choice
        ' whose value is "3".
        Return _SourceViewProperty.Definition.Choices.GetChoiceByValue(singleModelValue.ToString)
    End Function

    Public Overrides Function GetFormattedValueFromViewValue(viewValue As ComparableCollection(Of DefinitionChoiceBase, Integer)) As String
        Return ViewServiceValueHelpers.FormatChoiceList(viewValue)
    End Function

    Public Overrides Function GetXElementsFromSingleValue(val As DefinitionChoiceBase) As IEnumerable(Of XElement)
        Return val.GetXElements
    End Function
End Class

Public Class ViewServiceValueIntChoiceWeightedList
    Inherits ViewServiceValueListProxyBase(Of Definition.DefinitionIntegerMultiWeighted.SingleChoice, ViewSingleWeightedChoice, Long, Definition.DefinitionIntegerMultiWeighted)

    Public Sub New(SourceViewProperty As ViewServiceProperty)
        MyBase.New(SourceViewProperty, False)
    End Sub

    Public Overrides Function GetSingleModelValueFromViewValue(singleViewValue As ViewSingleWeightedChoice) As Definition.DefinitionIntegerMultiWeighted.SingleChoice
        ' Both the weight and the value are parsed from the chosen choices' strings with no guard.
        ' A missing choice or non-numeric text throws to the caller.
        Return New Definition.DefinitionIntegerMultiWeighted.SingleChoice With {.Weight = Long.Parse(singleViewValue.WeightChoice.ChoiceValue), .Value = Long.Parse(singleViewValue.ValueChoice.ChoiceValue)}
    End Function


    Protected Overrides Function CompareSingleValueTo(value As ViewSingleWeightedChoice, compareTo As Long) As Boolean
        ' Matching looks only at the value choice and ignores the weight. ValueChoice "5" matches
        ' compareTo 5 whatever its weight.
        Return value.ValueChoice.ChoiceValue = compareTo.ToString
    End Function

    Public Overrides Function GetFormattedValueFromViewValue(viewValue As ComparableCollection(Of ViewSingleWeightedChoice, Long)) As String
        Return ViewServiceValueHelpers.FormatWeightedChoiceList(viewValue)
    End Function

    Public Overrides Function GetSingleViewValueFromSingleModelValue(singleModelValue As Definition.DefinitionIntegerMultiWeighted.SingleChoice) As ViewSingleWeightedChoice
        ' The model value must exist among the definition's choices. Otherwise, or if building the
        ' view entry fails, InvalidSingleValueException is thrown with the offending value.
        Dim c = Definition.Choices.Entries.Where(Function(o) o.ChoiceValue = singleModelValue.Value.ToString)
        If Not c.Any Then Throw New InvalidSingleValueException(singleModelValue)
        Try
            Return New ViewSingleWeightedChoice(New WeightedChoiceList(Me, {}), singleModelValue)
        Catch ex As Exception
            Throw New InvalidSingleValueException(singleModelValue)
        End Try

    End Function

    ''' <summary>
    ''' The empty collection still holds one entry per definition choice, each with the first weight
    ''' entry. Weights therefore needs at least one entry, or First throws.
    ''' </summary>
    Protected Overrides Function _GetEmptyViewCollection() As ComparableCollection(Of ViewSingleWeightedChoice, Long)
        Return New ComparableCollection(Of ViewSingleWeightedChoice, Long)(AddressOf CompareSingleValueTo,
                                                                           Definition.Choices.Entries.Select(
                                                                               Function(item)
                                                                                   Return New ViewSingleWeightedChoice(New WeightedChoiceList(Me, {}), item, Definition.Weights.Entries.First)
                                                                               End Function))
    End Function

    ''' <summary>
    ''' The result covers every definition choice, in the order the definition lists them, whatever
    ''' items were supplied. Each choice is resolved by ChoiceFromItem.
    ''' </summary>
    Protected Overrides Function _GetViewCollection(items As IEnumerable(Of ViewSingleWeightedChoice)) As ComparableCollection(Of ViewSingleWeightedChoice, Long)
        Return New ComparableCollection(Of ViewSingleWeightedChoice, Long)(AddressOf CompareSingleValueTo,
                                                                           Definition.Choices.Entries.Select(Function(item) ChoiceFromItem(items, item)))
    End Function

    ''' <summary>
    ''' Suppose the choices are 1, 2 and 3 and the items hold only value 2 with weight 4. Entry 2 is
    ''' rebuilt from that item's model and keeps weight 4, while entries 1 and 3 get the first
    ''' weight. Any exception is logged and that entry becomes Nothing.
    ''' </summary>
    Private Function ChoiceFromItem(items As IEnumerable(Of ViewSingleWeightedChoice), item As DefinitionChoiceBase) As ViewSingleWeightedChoice

        Try
            If items.Any(Function(i) i.ValueChoice.ChoiceValue = item.ChoiceValue) Then
                Return New ViewSingleWeightedChoice(New WeightedChoiceList(Me, {}), items.First(Function(i) i.ValueChoice.ChoiceValue = item.ChoiceValue).GetModel)
            Else
                Return New ViewSingleWeightedChoice(New WeightedChoiceList(Me, {}), item, Definition.Weights.Entries.First)
            End If
        Catch ex As Exception
            log.Error(ex, NameOf(ChoiceFromItem))
            Return Nothing
        End Try

    End Function

End Class


''' <summary>
''' Model values are object ID strings and view values are the resolved service objects, compared by
''' ID. The constructor also creates the three spawn commands.
''' </summary>
Public Class ViewServiceValueObjectReference
    Inherits ViewServiceValueListProxyBase(Of String, ViewServiceObject, String, Definition.DefinitionObjectReference)

    Public Sub New(SourceViewProperty As ViewServiceProperty)
        MyBase.New(SourceViewProperty, True)
        _SpawnEmailGenerator = New RelayCommand(AddressOf SpawnMailGeneratorExecute)
        _SpawnWordGenerator = New RelayCommand(AddressOf SpawnWordGeneratorExecute)
        _SpawnTableView = New RelayCommand(AddressOf SpawnTableViewExecute)
    End Sub

    Public Overrides Function GetSingleModelValueFromViewValue(singleViewValue As ViewServiceObject) As String
        Return singleViewValue.ID
    End Function

    Protected Overrides Function CompareSingleValueTo(value As ViewServiceObject, compareTo As String) As Boolean
        Return value.ID = compareTo
    End Function

    ''' <summary>
    ''' The object is looked up by ID, and its display name is awaited before returning so that
    ''' formatting can read DisplayName.Value directly.
    ''' </summary>
    Public Overrides Async Function GetSingleViewValueFromSingleModelValueAsync(singleModelValue As String) As Task(Of ViewServiceObject)
        Dim o = Await Common.TodoServiceLocator.GetService(Of ObjectLookupService).Lookup(singleModelValue)
        Await o.DisplayName.LoadAsync
        Return o
    End Function


    Public Overrides Function GetFormattedValueFromViewValue(viewValue As ComparableCollection(Of ViewServiceObject, String)) As String
        ' Display names are joined with a bare comma, for example "Alpha,Beta".
        Return String.Join(",", viewValue.Select(Function(v) v.DisplayName.Value))
    End Function

    Private _SpawnEmailGenerator As RelayCommand
    Public ReadOnly Property SpawnEmailGenerator As Input.ICommand
        Get
            Return _SpawnEmailGenerator
        End Get
    End Property

    Private _SpawnWordGenerator As RelayCommand
    Public ReadOnly Property SpawnWordGenerator As Input.ICommand
        Get
            Return _SpawnWordGenerator
        End Get
    End Property

    Private _SpawnTableView As RelayCommand
    Public ReadOnly Property SpawnTableView As Input.ICommand
        Get
            Return _SpawnTableView
        End Get
    End Property

    Private Sub SpawnTableViewExecute()

        ' The table view is limited to the definition's allowed object types across all paths. It
        ' receives the current referenced objects and the workspace context.
        Dim pd As ViewModelDescriptorBase = New ViewSubObjectLibrary.Descriptor With {
                                                    .ObjectTypes = Definition.Selection.Allow,
                                                    .Paths = "*"}
        WPFServiceLocator.CallIntoView(New ViewReferenceFieldLibrary(
                                            GetValue,
                                            WPFServiceLocator.ViewWorkspace.WorkspaceContext,
                                            pd))

    End Sub

    Private Sub SpawnMailGeneratorExecute()
        ' The mail generator gets the current referenced objects and the property's root object,
        ' and lets the user pick a template.
        WPFServiceLocator.CallIntoView(New ViewMultiMailGenerator(GetValue, _SourceViewProperty.RootObject) With {.UserCanChooseTemplate = True})

    End Sub

    Private Sub SpawnWordGeneratorExecute()
        ' The referenced objects are copied into an array and ordered by comparing their
        ' DisplayName values before the Word generator receives them.
        Dim vsoList = GetValue.ToArray
        Array.Sort(vsoList, Function(o1, o2) o1.DisplayName.CompareTo(o2.DisplayName))
        WPFServiceLocator.CallIntoView(New WordTemplateCreator(vsoList, _SourceViewProperty.RootObject) With {.UserCanChooseTemplate = True})
    End Sub


    Private _SearchProvider As ViewSubObjectLibrary
    Private _SearchProviderDescriptor As ViewSubObjectLibrary.Descriptor

    ''' <summary>
    ''' The search provider is built once and then cached. A selection watcher on the definition
    ''' takes precedence over the list of allowed object types.
    ''' </summary>
    Public ReadOnly Property SearchProvider As ISearchable
        Get
            Dim d = Definition
            If _SearchProvider Is Nothing Then
                If d.Selection.Watcher IsNot Nothing Then
                    _SearchProviderDescriptor = New ViewSubObjectLibrary.Descriptor With {.Watcher = d.Selection.Watcher}
                Else
                    _SearchProviderDescriptor = New ViewSubObjectLibrary.Descriptor With {.ObjectTypes = d.Selection.Allow}
                End If
                _SearchProvider = New ViewSubObjectLibrary(_SearchProviderDescriptor)
                Dim count = _SearchProvider.Objects.Count
            End If
            Return _SearchProvider
        End Get
    End Property

    Public Overrides Async Function PreloadAsync(Optional force As Boolean = False) As Task(Of Integer)
        Return Await MyBase.PreloadAsync(force)
    End Function

    Public Shared ReadOnly PreloadStopper As New HashSet(Of String)

    ''' <summary>
    ''' A single object is written as a Ref element holding its ID.
    ''' </summary>
    Public Overrides Function GetXElementsFromSingleValue(val As ViewServiceObject) As IEnumerable(Of XElement)
        Return {New XElement("Ref", val.ID)}
    End Function
    ''' <summary>
    ''' The model's ID list is serialized directly, so no lookups are needed. IDs "a" and "b" give
    ''' two Ref elements, and an empty or null model gives an empty sequence.
    ''' </summary>
    Public Overrides Function GetXElements() As IEnumerable(Of XElement)
        Dim val = GetModelValue()
        If val.IsEmpty OrElse val.Value Is Nothing Then Return {}
        Return val.Value.Select(Function(Entry) New XElement("Ref", Entry))
    End Function

End Class

''' <summary>
''' Adds nothing, so it behaves exactly like an object reference.
''' </summary>
Public Class ViewServiceValueSubObjectReference
    Inherits ViewServiceValueObjectReference
    Public Sub New(SourceViewProperty As ViewServiceProperty)
        MyBase.New(SourceViewProperty)
    End Sub

End Class

End Namespace
