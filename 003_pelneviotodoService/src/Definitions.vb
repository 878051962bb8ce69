' Defines XML-serializable configuration objects: export path and ID filters, a list wrapper that
' passes items through Resolve(Of T), command descriptions, and a hierarchy of field descriptions.
' Each field description turns its configured Path or function name into a property path string, a
' .NET data type, a cell template name and a display string. FieldDescriptionBase holds the
' FieldOptions flags that drive read-only state, visibility, sorting and grouping, and subclasses
' change behavior only by overriding hooks such as _GetIsNumeric, GetDataType, DefaultTemplateName
' and GetPropertyPath. Several shared constructors register types with Common.Utilities.XMLHelper
' the first time each type is used. JSON fields send values through an optional Formatter and pass
' them through unchanged when none is set.
Imports System.ComponentModel
Imports System.Linq.Expressions
Imports System.Xml.Serialization
Imports pelnevio.Common
Imports pelnevio.todoService.Behaviors
Imports pelnevio.todoService.Syrenia
Imports pelnevio.todoService.FieldDefinitions
Imports Newtonsoft.Json
Imports pelnevio.todoservice.Enumerations


''' <summary>
''' Filters export by path and by ID. The comma-separated attribute strings are the serialized form,
''' and the list properties are parsed views of them.
''' </summary>
<XmlType("XMLExport")>
Public Class XMLExportOptions
    Inherits LabeledBehaviorBase

    <XmlAttribute("Exclude")>
    Public Property ExcludedPaths As String = ""

    <XmlAttribute("Include")>
    Public Property IncludedPaths As String = ""

    Private _Excludes As List(Of String)

    ''' <summary>
    ''' Parsed on first read and cached, so changing ExcludedPaths after the first read has no
    ''' effect on this list. " a, b " becomes ["a", "b"]; "a,,b" keeps an empty "" entry.
    ''' </summary>
    <XmlIgnore>
    Public ReadOnly Property Excludes As List(Of String)
        Get
            If _Excludes Is Nothing Then
                _Excludes = New List(Of String)
                If ExcludedPaths <> "" Then _Excludes = ExcludedPaths.Split(","c).Select(Function(p) p.Trim).ToList
            End If
            Return _Excludes
        End Get
    End Property

    Private _Includes As List(Of String)

    ''' <summary>
    ''' Same lazy parse-and-cache rule as Excludes, applied to IncludedPaths.
    ''' </summary>
    <XmlIgnore>
    Public ReadOnly Property Includes As List(Of String)
        Get
            If _Includes Is Nothing Then
                _Includes = New List(Of String)
                If IncludedPaths <> "" Then _Includes = IncludedPaths.Split(","c).Select(Function(p) p.Trim).ToList
            End If
            Return _Includes
        End Get
    End Property

    Public Property IDS As List(Of String)

    ''' <summary>
    ''' A non-empty include list takes priority and the exclude list is then ignored: with
    ''' Include="a,b" and Exclude="a", path "a" is accepted. Matching is exact and case-sensitive.
    ''' If both lists are empty, every path is accepted.
    ''' </summary>
    Public Function AcceptPath(p As String) As Boolean
        If Includes.Count > 0 Then Return Includes.Contains(p)
        If Excludes.Count > 0 Then Return Not Excludes.Contains(p)
        Return True
    End Function

    ''' <summary>
    ''' A Nothing or empty IDS list accepts every ID. Otherwise only exact, case-sensitive matches
    ''' are accepted.
    ''' </summary>
    Public Function AcceptID(id As String) As Boolean
        If IDS IsNot Nothing AndAlso IDS.Count > 0 Then Return IDS.Contains(id)
        Return True
    End Function

    ''' <summary>
    ''' A single mutable instance shared by all callers, so any change made through Default is seen
    ''' everywhere.
    ''' </summary>
    Shared _Default As New XMLExportOptions

    Public Shared ReadOnly Property [Default] As XMLExportOptions
        Get
            Return _Default
        End Get
    End Property
End Class

''' <summary>
''' An IList(Of T) over a private List. Items are passed through Resolve(Of T) when inserted, set,
''' read by index and looked up.
''' </summary>
Public Class BehaviorCollection(Of T As LabeledBehaviorBase)
    Implements IList(Of T)

    ''' <summary>
    ''' Runs once for each closed type T and registers that BehaviorCollection(Of T) with XMLHelper
    ''' against BehaviorBase before the type is first used.
    ''' </summary>
    Shared Sub New()
        Common.Utilities.XMLHelper.Register(Of BehaviorCollection(Of T))(GetType(BehaviorBase))
    End Sub

    Private _Store As New List(Of T)

    Default Public Property Item(index As Integer) As T Implements IList(Of T).Item
        Get
            ' The stored item is resolved again on every indexed read, so the value returned can
            ' differ from the object held in _Store.
            Return _Store(index).Resolve(Of T)
        End Get
        Set(value As T)
            _Store(index) = value.Resolve(Of T)
        End Set
    End Property

    Public ReadOnly Property Count As Integer Implements ICollection(Of T).Count
        Get
            Return _Store.Count
        End Get
    End Property

    Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of T).IsReadOnly
        Get
            Return False
        End Get
    End Property

    Public Sub Insert(index As Integer, item As T) Implements IList(Of T).Insert
        _Store.Insert(index, item.Resolve(Of T))
    End Sub

    Public Sub RemoveAt(index As Integer) Implements IList(Of T).RemoveAt
        _Store.RemoveAt(index)
    End Sub

    ''' <summary>
    ''' The resolved form is what gets stored, not the argument itself.
    ''' </summary>
    Public Sub Add(item As T) Implements ICollection(Of T).Add
        Dim val = item.Resolve(Of T)
        _Store.Add(val)
    End Sub

    Public Sub Clear() Implements ICollection(Of T).Clear
        _Store.Clear()
    End Sub

    Public Sub CopyTo(array() As T, arrayIndex As Integer) Implements ICollection(Of T).CopyTo
        _Store.CopyTo(array, arrayIndex)
    End Sub

    ''' <summary>
    ''' The argument is resolved before comparison, so lookups match against the stored resolved
    ''' form.
    ''' </summary>
    Public Function IndexOf(item As T) As Integer Implements IList(Of T).IndexOf
        Return _Store.IndexOf(item.Resolve(Of T))
    End Function

    Public Function Contains(item As T) As Boolean Implements ICollection(Of T).Contains
        Return _Store.Contains(item.Resolve(Of T))
    End Function

    Public Function Remove(item As T) As Boolean Implements ICollection(Of T).Remove
        Return _Store.Remove(item.Resolve(Of T))
    End Function

    ''' <summary>
    ''' Enumeration and CopyTo return the stored items directly, without the extra Resolve call that
    ''' the indexer makes.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Return _Store.GetEnumerator()
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _Store.GetEnumerator()
    End Function
End Class

''' <summary>
''' Groups command descriptions and names the object definitions they apply to.
''' </summary>
Public Class CommandCollection
    Inherits LabeledBehaviorBase

    <XmlAttribute("ObjectDefinitions")>
    Public Property AssociatedObjectDefinitionsString As String

    ''' <summary>
    ''' Recomputed from the string on every read, unlike the cached lists in XMLExportOptions.
    ''' </summary>
    Public ReadOnly Property AssociatedObjectDefinitions As IEnumerable(Of String)
        Get
            Return AssociatedObjectDefinitionsString.SplitAndTrim(",", False)
        End Get
    End Property

    Private _Items As BehaviorCollection(Of CommandDescriptionBase)

    ''' <summary>
    ''' Each item is written and read as a &lt;Command&gt; element.
    ''' </summary>
    <XmlElement("Command", GetType(CommandDescriptionBase))>
    Public Property Items As BehaviorCollection(Of CommandDescriptionBase)
        Get
            ' Created on first access, so both callers and the deserializer always get a list they
            ' can add to.
            If _Items Is Nothing Then _Items = New BehaviorCollection(Of CommandDescriptionBase)
            Return _Items
        End Get
        Set(value As BehaviorCollection(Of CommandDescriptionBase))
            _Items = value
        End Set
    End Property

End Class

''' <summary>
''' Describes one command: its script Action, where it can be invoked (Types) and its script
''' language.
''' </summary>
Public Class CommandDescriptionBase
    Inherits LabeledBehaviorBase

    Public Property Action As String

    ''' <summary>
    ''' The values are powers of two so they can be combined: LibrarySingle Or Form = 5 marks a
    ''' command for both places.
    ''' </summary>
    <Flags>
    Public Enum CommandTypes
        LibrarySingle = 1
        LibraryBatch = 2
        Form = 4
    End Enum

    <XmlAttribute>
    Public Property Types As CommandTypes = CommandTypes.LibrarySingle

    <XmlAttribute>
    Public Property Language As Languages = Languages.Javascript

    ''' <summary>
    ''' Copies only Label, IconName, Action, Types and Language. Any other member of the source is
    ''' not carried over.
    ''' </summary>
    Protected Sub CloneFrom(source As CommandDescriptionBase)
        Label = source.Label
        IconName = source.IconName
        Action = source.Action
        Types = source.Types
        Language = source.Language
    End Sub

End Class

Namespace FieldDefinitions

    ''' <summary>
    ''' Lets a field choose its value type through the DataType attribute instead of through a
    ''' subclass.
    ''' </summary>
    Public MustInherit Class DynamicDataTypeFieldDescriptionBase
        Inherits FieldDescription

        <XmlAttribute>
        Public Property DataType As FrameworkDataTypes = FrameworkDataTypes.Arbitrary

        Public Overrides Function _GetIsNumeric() As Boolean
            Return DataType = FrameworkDataTypes.IntType Or DataType = FrameworkDataTypes.RealType
        End Function

        ''' <summary>
        ''' Int maps to Long, Real to Double and Text to String. Any other value, Arbitrary
        ''' included, falls through to FieldDescriptionBase and yields Object.
        ''' </summary>
        Public Overrides Function GetDataType() As Type
            Select Case DataType
                Case FrameworkDataTypes.IntType
                    Return GetType(Long)
                Case FrameworkDataTypes.RealType
                    Return GetType(Double)
                Case FrameworkDataTypes.TextType
                    Return GetType(String)
            End Select
            Return MyBase.GetDataType()
        End Function
    End Class


    ''' <summary>
    ''' A field read from the DynamicData object: Path "Price" gives "DynamicData.Price".
    ''' </summary>
    Public Class DynamicFieldDescription
        Inherits DynamicDataTypeFieldDescriptionBase

        Public Overrides Function GetPropertyPath() As String
            Return $"DynamicData.{Path}"
        End Function
    End Class


    ''' <summary>
    ''' A field addressed by Path. Setting Path also sets FieldID, which is serialized as the ID
    ''' attribute.
    ''' </summary>
    Public Class FieldDescription
        Inherits FieldDescriptionBase

        ''' <summary>
        ''' Parameterless constructor required by XmlSerializer.
        ''' </summary>
        Public Sub New()

        End Sub

        Private _Path As String

        <XmlAttribute>
        Public Property Path As String
            Get
                Return _Path
            End Get
            Set(value As String)
                _Path = value
                FieldID = _Path
            End Set
        End Property

        Public Overrides Function GetPropertyPath() As String
            ' Path "Name" gives "Value[Name]".
            Return $"Value[{Path}]"
        End Function

        Public Overridable Function GetMatchPath() As String
            Return Path
        End Function

    End Class

    ''' <summary>
    ''' A JSON field without a typed cast. It inherits the "Value[Path]" property path from
    ''' FieldDescription.
    ''' </summary>
    Public MustInherit Class DynamicFieldBase
        Inherits JSONFieldBase

    End Class

    ''' <summary>
    ''' Fixes the data type to T and casts values with the VB CType conversion.
    ''' </summary>
    Public MustInherit Class DynamicFieldBase(Of T)
        Inherits DynamicFieldBase

        Public Overrides Function GetDataType() As Type
            Return GetType(T)
        End Function

        ''' <summary>
        ''' CType accepts convertible values, so the string "12" becomes 12 for Long, and Nothing
        ''' becomes the default of T. An unconvertible value throws InvalidCastException.
        ''' </summary>
        Public Overrides Function CastValue(value As Object) As Object
            Return CType(value, T)
        End Function
    End Class

    ''' <summary>
    ''' Its GetDataType is not overridden, so it reports Object.
    ''' </summary>
    <XmlType("DynGeneric")>
    Public Class DynamicField
        Inherits DynamicFieldBase

    End Class

    <XmlType("DynText")>
    Public Class DynamicTextField
        Inherits DynamicFieldBase(Of String)

        Protected Overrides Function DefaultTemplateName() As String
            Return "_DefaultPlainTextCellTemplate"
        End Function
    End Class

    <XmlType("DynFloat")>
    Public Class DynamicFloatField
        Inherits DynamicFieldBase(Of Double)

        Protected Overrides Function DefaultTemplateName() As String
            Return "_DefaultFloatCellTemplate"
        End Function

    End Class


    <XmlType("DynInt")>
    Public Class DynamicLongField
        Inherits DynamicFieldBase(Of Long)

        Protected Overrides Function DefaultTemplateName() As String
            Return "_DefaultIntegerCellTemplate"
        End Function

    End Class

    ''' <summary>
    ''' Dates reuse the plain-text cell template.
    ''' </summary>
    <XmlType("DynDateTime")>
    Public Class DynamicDateTimeField
        Inherits DynamicFieldBase(Of Date)

        Protected Overrides Function DefaultTemplateName() As String
            Return "_DefaultPlainTextCellTemplate"
        End Function
    End Class

    ''' <summary>
    ''' The common base for JSON-bound fields: an optional formatter, script-computed values and a
    ''' binding path.
    ''' </summary>
    Public MustInherit Class JSONFieldBase
        Inherits FieldDescription

        <XmlAttribute>
        Public Property FormatString As String

        Public Property Translations As TranslationsBase(Of String)

        ''' <summary>
        ''' Not serialized, so it has to be assigned in code after loading. While it is Nothing,
        ''' every conversion below is a pass-through.
        ''' </summary>
        <XmlIgnore>
        Public Formatter As ICustomJSONFieldFormatter

        Public Overridable Function CastValue(value As Object) As Object
            Return value
        End Function

        ''' <summary>
        ''' Without a formatter, returns an already completed task holding the value unchanged.
        ''' </summary>
        Public Overridable Function _ConvertAsync(jsonValue As Object) As Task(Of Object)
            If Formatter IsNot Nothing Then Return Formatter.JSONValueToViewValueAsync(Me, jsonValue)
            Return Task.FromResult(Of Object)(jsonValue)
        End Function

        ''' <summary>
        ''' The reverse of _ConvertAsync: turns a view value back into the JSON value.
        ''' </summary>
        Public Overridable Function _ConvertBack(viewValue As Object) As Object
            If Formatter IsNot Nothing Then Return Formatter.ViewValueToJSONValue(Me, viewValue)
            Return viewValue
        End Function

        ''' <summary>
        ''' Without a formatter, falls back to the overridable synchronous ToFormattedString.
        ''' </summary>
        Public Overridable Function ToFormattedStringAsync(value As Object) As Task(Of String)
            If Formatter IsNot Nothing Then Return Formatter.ToFormattedStringAsync(Me, value)
            Return Task.FromResult(Of String)(ToFormattedString(value))
        End Function

        ''' <summary>
        ''' Nothing gives "".
        ''' </summary>
        Protected Overridable Function ToFormattedString(value As Object) As String
            If value Is Nothing Then Return ""
            Return value.ToString
        End Function

        ''' <summary>
        ''' A non-empty Script or Func attribute makes the field read-only, because its value is
        ''' computed rather than edited.
        ''' </summary>
        Public Overrides Function _GetIsReadOnly() As Boolean
            Return AsyncScriptFunction <> "" OrElse ScriptFunction <> "" OrElse MyBase._GetIsReadOnly
        End Function

        <XmlAttribute("Script")>
        Public Property ScriptFunction As String = ""

        <XmlAttribute("Func")>
        Public Property AsyncScriptFunction As String = ""

        <XmlAttribute("Binding")>
        Public Property PathToValue As String = ""
    End Class

    ''' <summary>
    ''' Bridges the untyped CastValue to a typed _CastValue and reports T as the data type.
    ''' </summary>
    Public MustInherit Class JSONField(Of T)
        Inherits JSONFieldBase

        ''' <summary>
        ''' Runs once for each T and registers JSONField(Of T) with XMLHelper against itself and
        ''' JSONFieldBase.
        ''' </summary>
        Shared Sub New()
            Common.Utilities.XMLHelper.Register(Of JSONField(Of T))(GetType(JSONField(Of T)), GetType(JSONFieldBase))
        End Sub

        Protected MustOverride Function _CastValue(value As Object) As T

        Public Overrides Function GetDataType() As Type
            Return GetType(T)
        End Function

        Public Overrides Function CastValue(value As Object) As Object
            Return _CastValue(value)
        End Function
    End Class

    ''' <summary>
    ''' Marks every numeric JSON field so that IsNumeric is True.
    ''' </summary>
    Public MustInherit Class JSONNumeric(Of T)
        Inherits JSONField(Of T)

        Public Overrides Function _GetIsNumeric() As Boolean
            Return True
        End Function

    End Class

    <XmlType("JSONInt")>
    Public Class JSONFieldInt
        Inherits JSONNumeric(Of Integer)

        ''' <summary>
        ''' CType rounds to the nearest even number: 2.5 gives 2 and 3.5 gives 4.
        ''' </summary>
        Protected Overrides Function _CastValue(value As Object) As Integer
            Return CType(value, Integer)
        End Function
    End Class

    <XmlType("JSONBool")>
    Public Class JSONFieldBool
        Inherits JSONField(Of Boolean)

        Protected Overrides Function _CastValue(value As Object) As Boolean
            Return CType(value, Boolean)
        End Function
    End Class

    <XmlType("JSONFloat")>
    Public Class JSONFieldDouble
        Inherits JSONNumeric(Of Double)

        ''' <summary>
        ''' "F" uses the current culture's default number of decimals: with two, 3.14159 gives
        ''' "3.14". Nothing becomes 0 and gives "0.00", not the base class's "". A non-numeric value
        ''' throws.
        ''' </summary>
        Protected Overrides Function ToFormattedString(value As Object) As String
            Dim v = CType(value, Double)
            Return v.ToString("F")
        End Function

        Protected Overrides Function _CastValue(value As Object) As Double
            Return CType(value, Double)
        End Function
    End Class

    <XmlType("JSONText")>
    Public Class JSONFieldText
        Inherits JSONField(Of String)

        Protected Overrides Function _CastValue(value As Object) As String
            If value IsNot Nothing Then Return value.ToString
            Return ""
        End Function
    End Class

    ''' <summary>
    ''' Behaves exactly like JSONFieldText and differs only in its XML type name.
    ''' </summary>
    <XmlType("JSONFormatted")>
    Public Class JSONFieldTextFormatted
        Inherits JSONFieldText

    End Class

    <XmlType("JSONDate")>
    Public Class JSONFieldDate
        Inherits JSONField(Of DateTime)

        <XmlAttribute>
        Public Property DateFormat As String = ""

        ''' <summary>
        ''' When DateFormat is set, a value that cannot be cast to DateTime gives "" instead of
        ''' throwing. When DateFormat is empty, the value's own ToString is used.
        ''' </summary>
        Protected Overrides Function ToFormattedString(value As Object) As String
            Try
                If DateFormat <> "" Then Return CType(value, DateTime).ToString(DateFormat)
                Return MyBase.ToFormattedString(value)
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Returns the same "Value[Path]" as FieldDescription.
        ''' </summary>
        Public Overrides Function GetPropertyPath() As String
            Return MyBase.GetPropertyPath()
        End Function

        Protected Overrides Function _CastValue(value As Object) As DateTime
            Return CType(value, DateTime)
        End Function

    End Class

    ''' <summary>
    ''' A list of &lt;Translate&gt; elements, each mapping a source value to an output string.
    ''' </summary>
    Public Class TranslationsBase(Of T)

        <XmlElement("Translate")>
        Public Property Items As New List(Of TranslationBase(Of T))

    End Class

    Public Class TranslationBase(Of T)

        <XmlAttribute("From")>
        Public SourceValue As T

        <XmlAttribute("To")>
        Public Output As String

    End Class

    ''' <summary>
    ''' The root of all field descriptions. It holds the column layout settings, and its
    ''' FieldOptions flags feed the derived read-only, visibility, sort and grouping properties.
    ''' </summary>
    Public MustInherit Class FieldDescriptionBase
        Inherits LabeledBehaviorBase

        Public MustOverride Function GetPropertyPath() As String

        <XmlAttribute("ID")>
        Public Property FieldID As String

        ''' <summary>
        ''' The column width used when the attribute is absent.
        ''' </summary>
        <XmlAttribute>
        Public Property Width As Double = 125

        ''' <summary>
        ''' Decided by the overridable hook. FunctionFieldDescription turns grouping off.
        ''' </summary>
        Public ReadOnly Property AllowGroup As Boolean
            Get
                Return _GetAllowGroup()
            End Get
        End Property

        Protected Overridable Function _GetAllowGroup() As Boolean
            Return True
        End Function

        <XmlAttribute>
        Public Property Preload As Boolean = False

        Protected Overridable Function DefaultTemplateName() As String
            Return "FormattedValueDefaultTemplate"
        End Function

        Private _TemplateName As String

        <XmlAttribute("DataTemplate")>
        Public Property TemplateName As String
            Get
                ' In VB both Nothing and "" compare equal to "", so an unset name returns the
                ' subclass default. The serializer therefore also writes that default as the
                ' DataTemplate attribute.
                If _TemplateName = "" Then Return DefaultTemplateName()
                Return _TemplateName
            End Get
            Set(value As String)
                _TemplateName = value
            End Set
        End Property

        ''' <summary>
        ''' Numbered None=0, Sum=1, Avg=2, Cnt=3.
        ''' </summary>
        Public Enum StatFunctions
            None = 0
            Sum
            Avg
            Cnt
        End Enum

        Public Overridable Function GetDataType() As Type
            Return GetType(Object)
        End Function

        ''' <summary>
        ''' Registers FieldDescriptionBase with XMLHelper against LabeledBehaviorBase on first use
        ''' of the type.
        ''' </summary>
        Shared Sub New()
            Common.Utilities.XMLHelper.Register(Of FieldDescriptionBase)(GetType(FieldDescriptionBase), GetType(LabeledBehaviorBase))
        End Sub

        <XmlAttribute>
        Public StatFunction As StatFunctions = StatFunctions.None

        ''' <summary>
        ''' Returns the object's full XML serialization, not a short label.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Common.Utilities.XMLHelper.SerializeToString(Me)
        End Function

        <XmlAttribute("f")>
        Public Property QuickFilter As String

        ''' <summary>
        ''' A flags value. Every derived property below tests one flag with HasFlag.
        ''' </summary>
        <XmlAttribute("o")>
        Public Property FieldOptions As FieldOptions

        Public Overridable Function _GetIsNumeric() As Boolean
            Return False
        End Function

        Public ReadOnly Property IsNumeric As Boolean
            Get
                Return _GetIsNumeric()
            End Get
        End Property

        Public Overridable Function _GetIsReadOnly() As Boolean
            Return False
        End Function

        Public ReadOnly Property IsReadOnly As Boolean
            Get
                ' Either the ReadOnly flag or the subclass hook is enough to make the field
                ' read-only.
                Return FieldOptions.HasFlag(FieldOptions.ReadOnly) OrElse _GetIsReadOnly()
            End Get
        End Property

        Public ReadOnly Property ColumnVisible As Boolean
            Get
                Return Not FieldOptions.HasFlag(FieldOptions.Hidden)
            End Get
        End Property

        Public ReadOnly Property SortDirection As SortDirection
            Get
                ' Asc is tested first, so if both Asc and Desc are set the result is Ascending.
                If FieldOptions.HasFlag(FieldOptions.Asc) Then Return FieldDefinitions.SortDirection.Ascending
                If FieldOptions.HasFlag(FieldOptions.Desc) Then Return FieldDefinitions.SortDirection.Descending
                Return FieldDefinitions.SortDirection.None
            End Get
        End Property

        Public ReadOnly Property IsGrouping As Boolean
            Get
                Return FieldOptions.HasFlag(FieldOptions.Group)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A field computed from an expression, either a Watcher's SQL Where clause or a ValueBehavior.
    ''' Its value is addressed as FieldValue[Path].
    ''' </summary>
    Public Class FunctionFieldDescription
        Inherits DynamicDataTypeFieldDescriptionBase

        <XmlAttribute("lang")>
        Public Property Language As Languages = Languages.Flee

        Public ReadOnly Property ExpressionValue As String
            Get
                ' For SQL the text comes from the resolved Watcher's Where expression. For any
                ' other language it comes from ValueBehavior.ResolveValue applied to Expression.
                If Language = Languages.SQL Then
                    Return ExpressionWatcher.Resolve(Of Watcher).Where.ToString()
                End If

                Return ValueBehavior.ResolveValue(Expression)
            End Get
        End Property

        Public ReadOnly Property WatcherExpression As Syrenia.Expressions.RootExpression
            Get
                Return ExpressionWatcher.Resolve(Of Watcher).Where
            End Get
        End Property

        ''' <summary>
        ''' Computed fields cannot be grouped.
        ''' </summary>
        Protected Overrides Function _GetAllowGroup() As Boolean
            Return False
        End Function

        Public Overrides Function _GetIsNumeric() As Boolean
            Select Case DataType
                ' Unlike the base class, CollectionType also counts as numeric here.
                Case FrameworkDataTypes.IntType, FrameworkDataTypes.RealType, FrameworkDataTypes.CollectionType
                    Return True
            End Select
            Return False
        End Function

        Public Property Expression As ValueBehavior

        <XmlElement("Watcher")>
        Public Property ExpressionWatcher As Watcher

        Public Overrides Function GetPropertyPath() As String
            ' Path "Total" gives "FieldValue[Total]".
            Return $"FieldValue[{Path}]"
        End Function

    End Class

    ''' <summary>
    ''' A field whose value comes from a named function and is addressed as Func[FunctionName].
    ''' </summary>
    Public Class FunctionDescription
        Inherits FieldDescriptionBase

        <XmlAttribute>
        Public FunctionName As String

        Public Enum ReturnTypes
            Int
            Dbl
            Text
        End Enum

        <XmlAttribute>
        Public ReturnType As ReturnTypes = ReturnTypes.Int

        Public Overrides Function GetPropertyPath() As String
            Return $"Func[{FunctionName}]"
        End Function

        ''' <summary>
        ''' Int and any value outside the enum both give Integer. GetDataType is not overridden and
        ''' still reports Object.
        ''' </summary>
        Public Function GetPropertyType() As Type
            Select Case ReturnType
                Case ReturnTypes.Dbl
                    Return GetType(Double)
                Case ReturnTypes.Int
                    Return GetType(Integer)
                Case ReturnTypes.Text
                    Return GetType(String)
                Case Else
                    Return GetType(Integer)
            End Select
        End Function
    End Class

End Namespace
