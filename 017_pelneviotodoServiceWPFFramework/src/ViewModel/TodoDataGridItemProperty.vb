Imports System.ComponentModel

Imports FieldDefinitions

Imports pelnevio.Common.Utilities
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.WPFFramework.ViewModel.AutoFilters
Imports pelnevio.todoService.WPFFramework.ViewModel.Statistics

Imports Xceed.Wpf.DataGrid

Namespace ViewModel
    Public Class TodoDataGridItemProperty
        Inherits DataGridItemProperty
        Implements IFindable
        Implements IStatSource

        ''' <summary>
        ''' Filled lazily by FilterView. A subclass can assign it up front to bypass the type-based
        ''' choice.
        ''' </summary>
        Protected _FilterView As FilterViewBase
        Protected _Order As Integer = 0
        ''' <summary>
        ''' An empty label makes Label fall back to the definition or the field description.
        ''' </summary>
        Protected _Label As String = ""
        Private _SimplePath As String
        ''' <summary>
        ''' FieldName comes from Name, so the column binds to this item property only while Name
        ''' stays unchanged. Subclasses override this to adjust the column.
        ''' </summary>
        Public Overridable Function GetColumn() As Column
            Dim col As New Column
            col.FieldName = Name
            col.Title = Label
            col.GroupDescription = LibraryRowAutoGroupManager.Instance.GetGroupDescription(Name, Label)
            ' The selector picks each cell's template from the column's field description.
            col.CellContentTemplateSelector = New FieldTemplateSelector
            Return col
        End Function

        Public ReadOnly Property IsNumeric As Boolean Implements IStatSource.IsNumeric
            Get
            If SourceDefinition IsNot Nothing Then
                ' AndAlso binds tighter than OrElse, so this reads as (numeric definition without
                ' choice entries) OrElse object reference. An integer with three choices is
                ' therefore not numeric, while any object reference is.
                Return SourceDefinition.IsNumeric AndAlso (SourceDefinition.Choices Is Nothing OrElse SourceDefinition.Choices.Entries.Count = 0) OrElse TypeOf SourceDefinition Is Definition.DefinitionObjectReference
            ElseIf PathInfo IsNot Nothing AndAlso PathInfo.FieldDescription IsNot Nothing Then
                Return PathInfo.FieldDescription.IsNumeric
            End If
            Return False
            End Get
        End Property

        ''' <summary>
        ''' Multi-value definitions are checked first, then object references, then dates;
        ''' everything else, including properties without a definition, gets the single formatted
        ''' value counter.
        ''' </summary>
        Public Overridable Function GetCountSegment(Optional SumProperty As Object = Nothing) As StatisticViewBase Implements IStatSource.GetCountSegment
            If SourceDefinition IsNot Nothing Then
                If TypeOf SourceDefinition Is Definition.DefinitionIntegerMulti OrElse TypeOf SourceDefinition Is Definition.DefinitionTextMulti Then
                    ' TryCast turns a SumProperty of any other type into Nothing instead of
                    ' throwing.
                    Return New ViewMultiValueCounter(Me) With {.SumProperty = TryCast(SumProperty, TodoDataGridItemProperty)}
                End If
            End If

            ' TypeOf on a Nothing SourceDefinition is False, so a property without a definition
            ' falls through to the final branch.
            If TypeOf SourceDefinition Is Definition.DefinitionObjectReference Then
                Return New ViewReferenceCounter(Me) With {.SumProperty = TryCast(SumProperty, TodoDataGridItemProperty)}
            ElseIf SourceDefinition IsNot Nothing AndAlso TypeOf SourceDefinition Is Definition.DefinitionDateTime Then
                Return New ViewDateCounter(Me) With {.SumProperty = TryCast(SumProperty, TodoDataGridItemProperty)}
            Else
                Return New ViewSingleFormattedValueCounter(Me) With {.SumProperty = TryCast(SumProperty, TodoDataGridItemProperty)}
            End If
        End Function

        Public ReadOnly Property FilterView As FilterViewBase
            Get
                ' Built once and cached. It starts as NoFilter, so a type that no branch matches
                ' keeps NoFilter for good. Without a definition, PathInfo is read, so it must not
                ' be Nothing on that path.
                If _FilterView Is Nothing Then
                    _FilterView = New NoFilter
                    If SourceDefinition IsNot Nothing Then
                        If TypeOf SourceDefinition Is Definition.DefinitionText Then
                            _FilterView = New CustomTextFilter(TryCast(SourceDefinition, Definition.DefinitionText), SourceProvider, PathInfo)

                        ElseIf TypeOf SourceDefinition Is Definition.DefinitionInteger Then
                            ' A choice list turns an integer into a list selection. This matches
                            ' IsNumeric, which treats such fields as non-numeric.
                            If SourceDefinition.Choices IsNot Nothing AndAlso SourceDefinition.Choices.Entries.Count > 0 Then
                                _FilterView = New ListSelectionFilter(TryCast(SourceDefinition, Definition.DefinitionInteger), SourceProvider, PathInfo)
                            Else
                                _FilterView = New WholeNumberFilter(TryCast(SourceDefinition, Definition.DefinitionInteger), SourceProvider, PathInfo)
                            End If


                        ElseIf TypeOf SourceDefinition Is Definition.DefinitionDateTime Then
                            _FilterView = New DateFilter(TryCast(SourceDefinition, Definition.DefinitionDateTime), SourceProvider, PathInfo)
                        ElseIf TypeOf SourceDefinition Is Definition.DefinitionIntegerMulti Then
                            _FilterView = New ListSelectionFilter(TryCast(SourceDefinition, Definition.DefinitionIntegerMulti), SourceProvider, PathInfo)

                        ElseIf TypeOf SourceDefinition Is Definition.DefinitionObjectReference Then
                            _FilterView = New ObjectReferenceFilter(SourceProvider, PathInfo)
                        End If

                    ElseIf PathInfo.FieldType = Common.PathInfo.FieldTypes.FunctionDescription Then
                        ' DataType is assigned by FromPathInfo's object initializer after
                        ' construction, so reading FilterView before then leaves a function column
                        ' with NoFilter. Only Integer (Int32) qualifies here.
                        If DataType = GetType(Integer) Then
                            _FilterView = New WholeNumberFilter(SourceProvider, PathInfo)
                        End If
                    ElseIf PathInfo.FieldType = Common.PathInfo.FieldTypes.ReverseReference Then
                        _FilterView = New ObjectReferenceFilter(SourceProvider, PathInfo)
                    End If


                End If
                Return _FilterView
            End Get
        End Property

        Public ReadOnly Property Order As Integer
            Get
                Return _Order
            End Get
        End Property


        ''' <summary>
        ''' An explicit _Label wins, then the definition's label, then the field description's
        ''' label. The last case needs a non-Nothing PathInfo.
        ''' </summary>
        Public ReadOnly Property Label As String
            Get
                If _Label <> "" Then
                    Return _Label
                ElseIf SourceDefinition IsNot Nothing Then
                    Return SourceDefinition.Label
                Else
                    Return PathInfo.FieldDescription.Label
                End If
            End Get
        End Property

        Public Sub New(sourceDefinition As Definition.DefinitionFieldBase, pathinfo As PathInfo, provider As IDataGridPropertyProvider)
            MyBase.New()

            ' The ReadOnly auto-properties are set through their backing fields, which is only
            ' possible inside the class, here in the constructor.
            _sourceProvider = provider
            _PathInfo = pathinfo
            _SourceDefinition = sourceDefinition
        End Sub

        Public Sub New(pathinfo As PathInfo, provider As IDataGridPropertyProvider)
            MyBase.New()

            _sourceprovider = provider
            _PathInfo = pathinfo
            _SourceDefinition = Nothing
        End Sub

        Public Property SimplePath As String
            Get
                ' Nothing until assigned; FromPathInfo sets it only for definition and
                ' object-property fields.
                Return _simplepath
            End Get
            Set(value As String)
                _SimplePath = value
            End Set
        End Property

        Public ReadOnly Property PathInfo As Common.PathInfo
        Public ReadOnly Property SourceDefinition As Definition.DefinitionFieldBase
        Public ReadOnly Property SourceProvider As IDataGridPropertyProvider


        ''' <summary>
        ''' Picks the property type from pi.FieldType and sets its binding path, Name, DataType and
        ''' editability. Definitions are only consulted for definition and object-property fields.
        ''' </summary>
        Public Overloads Shared Function FromPathInfo(pi As Common.PathInfo, definitions As IEnumerable(Of Definition.DefinitionObject), subobjects As Definition.DefinitionSubObject,
                                                      provider As IDataGridPropertyProvider) As TodoDataGridItemProperty

            Select Case pi.FieldType
                Case Common.PathInfo.FieldTypes.ReadOnlyDate
                    Return New TodoInternalProperty(provider, pi, GetType(ObservableValueBase))

                Case Common.PathInfo.FieldTypes.FunctionDescription
                    Dim label As String = pi.FieldDescription.Label
                    ' An empty description label falls back to the path, and the result becomes
                    ' Name.
                    If label = "" Then label = pi.Path

                    Dim functiondescription = CType(pi.FieldDescription, FieldDefinitions.FunctionDescription)

                    ' ValuePath reaches one level past GetPropertyPath, through a Value member,
                    ' and DataType comes from the function description.
                    Return New TodoDataGridItemProperty(pi, provider) With {.DataType = functiondescription.GetPropertyType, .ValuePath = pi.FieldDescription.GetPropertyPath & ".Value", .Name = label, .IsReadOnly = True}

                Case Common.PathInfo.FieldTypes.ReverseReference
                    Dim label As String = pi.FieldDescription.Label
                    If label = "" Then label = pi.Path

                    ' Unlike definition fields, this sorts directly with ServicePropertyComparer
                    ' and stays editable.
                    Return New TodoDataGridItemProperty(pi, provider) With {.DataType = GetType(ObservableValueBase), .ValuePath = pi.FieldDescription.GetPropertyPath, .Name = label, .IsReadOnly = False, .SortComparer = ServicePropertyComparer.Instance}

                Case Common.PathInfo.FieldTypes.FieldDescription, Common.PathInfo.FieldTypes.ObjectProperty
                    Dim label As String = pi.FieldDescription.Label
                    ' Name and SimplePath start as a random GUID and keep it unless the
                    ' description label is empty and a definition is found.
                    Dim fldname As String = Guid.NewGuid.ToString

                    ' Requires definitions to be non-empty with a DefinitionWithItems first: First
                    ' throws on an empty sequence, and CType throws on another type. fd may be
                    ' Nothing and is then passed on as the source definition.
                    Dim fd As Definition.DefinitionFieldBase = CType(definitions.First, Definition.DefinitionWithItems).FindDefinitionByID(pi.Path)

                    Dim simplepath As String = fldname

                    If label = "" AndAlso fd IsNot Nothing Then
                        label = fd.Label
                        fldname = fd.ID
                        simplepath = fldname

                        ' Example: fd.ID "prio" under a sub-object with ID "sub" gives Name
                        ' "sub.prio" and SimplePath "-prio", while a plain field gives "prio" for
                        ' both. subobjects must be non-Nothing on this path.
                        If pi.FieldType = Common.PathInfo.FieldTypes.ObjectProperty Then
                            label = subobjects.Label & ": " & label
                            fldname = subobjects.ID & "." & fldname
                            simplepath = "-" & simplepath
                        End If
                    End If

                    ' Sorting uses no comparer here; ServicePropertyComparer only orders group and
                    ' statistic results.
                    Return New TodoDataGridItemProperty(fd, pi, provider) With {.DataType = GetType(ObservableValueBase), .ValuePath = pi.FieldDescription.GetPropertyPath, .Name = fldname, .SimplePath = simplepath, .IsReadOnly = False, .SortComparer = Nothing, .GroupSortStatResultComparer = ServicePropertyComparer.Instance}

                Case Common.PathInfo.FieldTypes.FleeFunctionDescription
                    Return New TodoDataGridItemFleeProperty(pi, provider)

                Case Common.PathInfo.FieldTypes.Internal
                    Return New TodoDataGridItemProperty(pi, provider) With {.ValuePath = pi.FieldDescription.GetPropertyPath, .Name = pi.FieldDescription.Label, .IsReadOnly = True, .DataType = pi.FieldDescription.GetDataType}
            End Select

            ' Field types not handled above yield Nothing, so callers get no property for them.
            Return Nothing
        End Function

        ''' <summary>
        ''' A FieldDescription is matched by its match path and any other description by FieldID,
        ''' both through MatchesPath.
        ''' </summary>
        Friend Function MatchesField(field As FieldDefinitions.FieldDescriptionBase) As Boolean
            If TypeOf field Is FieldDefinitions.FieldDescription Then
                Return MatchesPath(CType(field, FieldDefinitions.FieldDescription).GetMatchPath)
            Else
                Return MatchesPath(field.FieldID)
            End If
        End Function

        Friend Function MatchesPath(dataPath As String) As Boolean
            ' VB string equality treats Nothing as "", so an empty dataPath matches a property
            ' whose SimplePath was never set.
            Return dataPath = SimplePath OrElse dataPath = Name
        End Function


        ''' <summary>
        ''' Scores only 1 or 0, using the pattern's own user-text matching against Label.
        ''' </summary>
        Public Function Matches(pattern As SearchPattern) As Double Implements IFindable.Matches
            If pattern.MatchUserText(Label) Then
                Return 1
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Returns the same fallback chain as Label, so lists show the property by its column
        ''' title.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Label
        End Function
    End Class
End Namespace
