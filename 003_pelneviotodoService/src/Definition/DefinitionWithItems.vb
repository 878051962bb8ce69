' Holds a definition node that owns an ordered list of child definitions, serialised from XML
' under one element name per child type. Initialisation walks the children: it resolves each
' external source import, merging local overrides and removals into the imported copy. It then
' fills gaps from a named abstract on the root collection. The same child list drives the
' depth-first searches, the parent wiring, the recursive visitor and the JSON output. Field
' lookups flatten content groups so that data scaffolds get one key per field or sub-object ID.
Imports pelnevio.Common.Utilities.DataModel
Imports Newtonsoft.Json.Linq
Imports System.Runtime.CompilerServices
Imports System.Xml.Serialization

Namespace Definition


    Public MustInherit Class DefinitionWithItems
        Inherits DefinitionBase

        ''' <summary>
        ''' New definitions start with no field or object flags set until XML or code assigns them.
        ''' </summary>
        Protected Sub New()
            FieldFlags = Enumerations.FieldFlags.NoFlags
            ObjectFlags = Enumerations.ObjectFlags.NoFlags
        End Sub

        <XmlAttribute()> Public Property FieldFlags As Enumerations.FieldFlags
        <XmlAttribute()> Public Property ObjectFlags As Enumerations.ObjectFlags


        ''' <summary>
        ''' XmlSerializer chooses the concrete child type from the element name, so each child type
        ''' that can appear in the list needs its own mapping here.
        ''' </summary>
        <XmlElement(GetType(DefinitionFieldBase), ElementName:="Field"),
         XmlElement(GetType(DefinitionCommand), ElementName:="Command"),
         XmlElement(GetType(DefinitionContentGroup), ElementName:="ContentGroup"),
        XmlElement(GetType(DefinitionObject), ElementName:="Object"),
            XmlElement(GetType(DefinitionSubObject), ElementName:="SubObject"), XmlElement(GetType(DefinitionAbstract), ElementName:="Abstract"),
            XmlElement(GetType(DefinitionRemove), ElementName:="Removes")>
        Public Property Items As List(Of DefinitionBase)
            Get
                ' The list is created lazily, so callers never see Nothing even before
                ' deserialisation or assignment.
                If _Items Is Nothing Then _Items = New DefinitionList
                Return _Items
            End Get
            Set(value As List(Of DefinitionBase))
                ' The assigned list is copied into a fresh DefinitionList, so later changes to the
                ' caller's list do not reach this node.
                _Items = New DefinitionList
                For Each i In value
                    _Items.Add(i)
                Next
            End Set
        End Property

        Private _Items As DefinitionList


        Public Overrides Function ToJson() As String
            Dim result = GetJson()
            Return result
        End Function

        Private Function GetJson() As String
            'make the items json
            Dim items = String.Join(",", Me.Items.Select(Function(i) i.ToJson))

            ' Only the children are emitted, as a JSON array in list order; a node with no items
            ' yields "[]".
            Return String.Format("[{0}]", items)
        End Function

        ''' <summary>
        ''' MyBase handles this node before any child. The optional recursinator is told on entry
        ''' before the subtree and on leave after the whole subtree.
        ''' </summary>
        Public Overrides Sub RecursiveCall(ItemOperation As ItemOperationDelegate, rec As RecursinatorBase)
            If rec IsNot Nothing Then rec.EnterRecursion(Me)
            MyBase.RecursiveCall(ItemOperation, rec)
            For Each item In Items
                item.RecursiveCall(ItemOperation, rec)
            Next
            If rec IsNot Nothing Then rec.LeaveRecursion(Me)
        End Sub

        Friend Function RemoveItem(ByVal RemoveID As String) As Boolean
            ' Every child with a matching ID is removed, not just the first; the result is True
            ' when at least one was removed.
            Return Items.RemoveAll(Function(i) i.ID = RemoveID) > 0 'this is the fast way
        End Function

        ''' <summary>
        ''' Only the first child with the same ID is removed, and the new item is always appended.
        ''' Replacing B in [A, B, C] therefore gives [A, C, B'].
        ''' </summary>
        Friend Sub AddOrReplaceItem(ByVal i As DefinitionBase)
            Dim idx = Items.FindIndex(Function(x) x.ID = i.ID) 'find existing definition of same id
            If idx >= 0 Then Items.RemoveAt(idx) 'And remove if necessary

            Items.Add(i)
        End Sub

        ''' <summary>
        ''' This node takes the given parent, and each child is re-parented to this node, so the
        ''' whole subtree stays consistent.
        ''' </summary>
        Protected Friend Overrides Sub SetParentRecursive(parent As DefinitionBase)
            MyBase.SetParentRecursive(parent)
            For Each item In Items
                item.SetParentRecursive(Me)
            Next
        End Sub

        Public Overrides ReadOnly Property DataType As Enumerations.FrameworkDataTypes
            Get
                Return Enumerations.FrameworkDataTypes.CollectionType
            End Get
        End Property

        ''' <summary>
        ''' Searches depth-first in list order and checks each child's own label before descending
        ''' into it, so a matching parent wins over a matching descendant.
        ''' </summary>
        Public Overrides Function FindFirstDefinitionByLabel(label As String) As DefinitionBase
            For Each subitem In Items
                If subitem.Label = label Then Return subitem
                If TypeOf subitem Is DefinitionWithItems Then
                    Dim found = DirectCast(subitem, DefinitionWithItems).FindFirstDefinitionByLabel(label)
                    If found IsNot Nothing Then Return found
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' A child of type T that fails the predicate is skipped with its children unsearched. Only
        ''' children that are not T and still hold items are descended into.
        ''' </summary>
        Public Function TryFindDefinition(Of T As DefinitionBase)(predicate As Func(Of T, Boolean)) As T
            For Each subitem In Items
                If TypeOf subitem Is T Then
                    If Not predicate(subitem) Then Continue For
                    Return subitem
                End If
                If TypeOf subitem Is DefinitionWithItems Then
                    Dim found = DirectCast(subitem, DefinitionWithItems).TryFindDefinition(Of T)(predicate)
                    If found IsNot Nothing Then Return found
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Recurses only into children that hold items, unlike GetDefinitionByID, which asks every
        ''' child through its own override.
        ''' </summary>
        Public Function FindDefinitionByID(id As String) As DefinitionBase
            For Each subitem In Items
                If subitem.ID = id Then Return subitem
                If TypeOf subitem Is DefinitionWithItems Then
                    Dim found = DirectCast(subitem, DefinitionWithItems).FindDefinitionByID(id)
                    If found IsNot Nothing Then Return found
                End If
            Next
            Return Nothing
        End Function

        Public Overrides Function GetDefinitionByID(id As String) As DefinitionBase
            For Each subitem In Items
                If subitem.ID = id Then Return subitem
                Dim d = subitem.GetDefinitionByID(id)
                If d IsNot Nothing Then Return d
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Content groups are flattened: their fields and sub-objects are collected recursively in
        ''' place of the group itself. Commands, objects and abstracts are left out.
        ''' </summary>
        Private Function GetFields() As List(Of DefinitionBase)
            Dim result As New List(Of DefinitionBase)
            For Each p In Items
                If TypeOf p Is DefinitionFieldBase OrElse TypeOf p Is DefinitionSubObject Then
                    result.Add(p)
                End If
                If TypeOf p Is DefinitionContentGroup Then
                    result.AddRange(DirectCast(p, DefinitionWithItems).GetFields)
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' The sub-object test comes first, so it decides the result for a type that passes both
        ''' tests. Any other kind of definition yields Nothing.
        ''' </summary>
        Public Shared Function FailSaveDefaultData(item As DefinitionBase) As JToken
            If TypeOf item Is DefinitionSubObject Then Return New JArray
            If TypeOf item Is DefinitionFieldBase Then Return AtomicValueModel.Empty
            Return Nothing
        End Function

        ''' <summary>
        ''' Keys are child IDs. A duplicate ID, for example a field repeated inside a content group,
        ''' makes JObject.Add throw.
        ''' </summary>
        Public Function GetEmptyDataScaffold() As JObject
            Dim result As New JObject
            For Each p In Me.GetFields
                If TypeOf p Is DefinitionFieldBase OrElse TypeOf p Is DefinitionSubObject Then
                    result.Add(p.ID, FailSaveDefaultData(p))
                End If
            Next
            Return result
        End Function


        Private Async Function ResolveInheritance(originalDefinition As DefinitionBase) As Task(Of DefinitionBase)

            ' Inheritance applies only to item-holding definitions with a BasedOn name, and only
            ' when the root definition is a DefinitionCollection that can supply the abstract.
            If originalDefinition.BasedOn <> "" AndAlso TypeOf originalDefinition Is DefinitionWithItems AndAlso RootDefinition IsNot Nothing AndAlso TypeOf RootDefinition Is DefinitionCollection Then
                Dim abstract = RootDefinition.GetAbstract(originalDefinition.BasedOn)
                If abstract IsNot Nothing Then
                    'add all items in the abstract that aren't replaced by items in this definition
                    For Each abstractItem In abstract.Items
                        ' Each abstract item not overridden by ID is initialized with the inheriting
                        ' definition as caller and appended after that definition's own items.
                        If DirectCast(originalDefinition, DefinitionWithItems).Items.Exists(Function(x) x.ID = abstractItem.ID) Then Continue For
                        ' The abstract's item is cloned, so the abstract stays unchanged and each
                        ' inheriting definition gets its own copy.
                        Dim newItem = abstractItem.GetClone
                        Await newItem.OnInitialize(originalDefinition)
                        DirectCast(originalDefinition, DefinitionWithItems).Items.Add(newItem)
                    Next

                    ' Display name, icon, icon overlay and colour are copied from the abstract
                    ' only where the inheriting definition leaves them empty.
                    If originalDefinition.DisplayName = "" Then originalDefinition.DisplayName = abstract.DisplayName
                    If originalDefinition.MDI_Icon = "" Then originalDefinition.MDI_Icon = abstract.MDI_Icon
                    If originalDefinition.MDI_IconOverlay = "" Then originalDefinition.MDI_IconOverlay = abstract.MDI_IconOverlay
                    If originalDefinition.Color = "" Then originalDefinition.Color = abstract.Color
                End If
            End If

            Return originalDefinition

        End Function


        Private Async Function ResolveImport(originalDefinition As DefinitionBase) As Task(Of DefinitionBase)

            Dim newDefinition As DefinitionBase = New DefinitionMissing

            ' A non-empty Source means the child is a reference: the loaded definition replaces
            ' it, and the reference's own items act as overrides.
            If originalDefinition.Source <> "" Then
                newDefinition = Await originalDefinition.Import(originalDefinition.Loader)

                ' The imported definition is initialised with this node as caller before the
                ' overrides are merged, so its own imports are already resolved.
                Await newDefinition.OnInitialize(Me)

                If TypeOf newDefinition Is DefinitionWithItems Then
                    For Each i In DirectCast(originalDefinition, DefinitionWithItems).Items
                        ' A Removes entry deletes every imported item with its ID instead of being
                        ' added.
                        If TypeOf i Is DefinitionRemove Then
                            DirectCast(newDefinition, DefinitionWithItems).RemoveItem(i.ID)
                            Continue For
                        End If

                        ' Each local override is itself import-resolved and then replaces the
                        ' imported item with the same ID, or is appended when no item matches.
                        DirectCast(newDefinition, DefinitionWithItems).AddOrReplaceItem(Await CType(newDefinition, DefinitionWithItems).ResolveImport(i))
                    Next
                End If

                newDefinition.ResolvedFrom = originalDefinition
                ' With a seed set, NewID is applied to every node of the imported tree, so several
                ' imports of one source can get different IDs.
                If originalDefinition.NewIDSeed <> "" Then newDefinition.RecursiveCall(Sub(i, rec) i.NewID(originalDefinition.NewIDSeed), Nothing)
            Else
                ' Without a source, the child is initialised in place with this node as caller and
                ' returned unchanged.
                Await originalDefinition.OnInitialize(Me)
                newDefinition = originalDefinition
            End If

            Return newDefinition
        End Function

        Protected Friend Overrides Async Function OnInitialize(calledFrom As DefinitionBase) As Task(Of Boolean)
            Try
                ' The parent is set before the children are resolved, so lookups through
                ' RootDefinition can work during inheritance.
                SetParent(calledFrom)
                Dim NewItems As New DefinitionList

                For Each i In Items
                    ' Removes entries are dropped here. They only have meaning inside a Source
                    ' reference, where ResolveImport applies them.
                    If TypeOf i Is DefinitionRemove AndAlso (Not TypeOf i Is DefinitionMissing) Then Continue For
                    i.SetParent(Me)
                    NewItems.Add(Await ResolveImport(i))
                Next
                _Items = NewItems

                For Each i In _Items
                    If TypeOf i Is DefinitionRemove AndAlso (Not TypeOf i Is DefinitionMissing) Then Continue For
                    ' ResolveInheritance changes the definition in place and returns the same
                    ' object, so its effect stays on the items already in NewItems.
                    i = Await ResolveInheritance(i)
                Next
                _Items = NewItems

                Return True
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Async Function DataScaffoldAsync(defaultValueProvider As IDefaultValueProviderAsync) As Task(Of JObject)
            Dim result As New JObject
            For Each p In Me.GetFields
                If TypeOf p Is DefinitionFieldBase OrElse TypeOf p Is DefinitionSubObject Then
                    Try
                        ' A failure in the provider for one field falls back to that field's
                        ' fail-safe default, so one bad default does not abort the whole scaffold.
                        Dim val = Await defaultValueProvider.GetDefaultValueAsync(p)
                        result.Add(p.ID, val)
                    Catch ex As Exception
                        result.Add(p.ID, FailSaveDefaultData(p))
                    End Try

                End If
            Next
            Return result
        End Function

    End Class

End Namespace
