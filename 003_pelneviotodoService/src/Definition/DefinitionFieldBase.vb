' Provides the abstract base for field definitions, plus placeholder and removal definition types.
' The base holds the XML-bound settings, such as the result expression, flags, link, choices and
' demo, and derives the read-only, required and highlighted state from them. Public methods like
' FormatValue, DeSerializeFromJToken and Match guard or default their inputs, then delegate to
' protected members that each subclass supplies. Fields are equal when their Path text is equal.
' OnInitialize sets the parent and then replaces a sourced choice list with its imported version.
Imports pelnevio.todoService.Enumerations
Imports pelnevio.Common.Interfaces
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.Json
Imports pelnevio.todoService.Syrenia.Expressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq


Imports System.Xml.Serialization
Imports System.Xml.Schema

Namespace Definition




    ''' <summary>
    ''' Subclasses keep this root and add their own XmlType, so one element name carries every field
    ''' kind.
    ''' </summary>
    <XmlRoot("Field")>
    Public MustInherit Class DefinitionFieldBase
        Inherits DefinitionWithItems
        Implements System.Collections.Generic.IEqualityComparer(Of DefinitionFieldBase)

        Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

        <XmlAttribute("Result")>
        Public Property ResultExpression As String = ""

        ''' <summary>
        ''' By default the getter is asked for an untyped value. Subclasses can override this to
        ''' request their own type.
        ''' </summary>
        Public Overridable Function GetModelValueFrom(getter As IModelValueGetter) As Result(Of Object)
            Return getter.GetModelValue(Of Object)()
        End Function

        ''' <summary>
        ''' Values that StringHelper.IsNullOrEmpty reports as empty sort first and are equal to each
        ''' other. Other values compare as trimmed strings, so " b" against "a" gives a positive
        ''' result.
        ''' </summary>
        Public Overridable Function Compare(x As Object, y As Object) As Integer
            If StringHelper.IsNullOrEmpty(x) Then
                If StringHelper.IsNullOrEmpty(y) Then
                    Return 0
                Else
                    Return -1
                End If
            Else
                If StringHelper.IsNullOrEmpty(y) Then
                    Return 1
                Else
                    Return String.Compare(x.ToString.Trim, y.ToString.Trim)
                End If
            End If
        End Function

        ''' <summary>
        ''' Subclasses can set this to force read-only mode regardless of flags, link or result
        ''' expression.
        ''' </summary>
        Protected _IsReadOnly As Boolean = False

        Public ReadOnly Property IsReadOnly As Boolean
            Get
                ' In Visual Basic, Nothing compares equal to "" here, so an unset Link or
                ' ResultExpression does not make the field read-only.
                Return _IsReadOnly OrElse
                        Link <> "" OrElse
                        ResultExpression <> "" OrElse FieldFlags.HasFlag(FieldFlags.ReadOnly)
            End Get
        End Property

        Public ReadOnly Property IsEditable As Boolean
            Get
                Return Not IsReadOnly
            End Get
        End Property

        Public ReadOnly Property ModelType() As Type
            Get
                Return GetDBType(_imDataType)
            End Get
        End Property

        ''' <summary>
        ''' ConvertValue targets this type. Object, the default, means any value passes through
        ''' unchanged.
        ''' </summary>
        Public Overridable ReadOnly Property DotNetType() As Type
            Get
                Return GetType(Object)
            End Get
        End Property

        Private _imDataType As FrameworkDataTypes

        Public Overrides ReadOnly Property DataType As FrameworkDataTypes
            Get
                Return _imDataType
            End Get
        End Property

        ''' <summary>
        ''' The data type is fixed at construction, and DataType only reads it back.
        ''' </summary>
        Public Sub New(DataType As FrameworkDataTypes)
            _imDataType = DataType
        End Sub

        'Inherited ' To call from inherited classes after parsing the Value into the correct type
        Protected Overridable Function Verify(Value As IComparable) As Boolean
            Return True
        End Function

        Public Function VerifyValue(Value As Object) As Boolean
            Return True
        End Function

        Friend Function CanVerify(Value As IComparable) As Boolean
            ' AndAlso means VerifyValue is evaluated only after Verify has passed.
            Return Verify(Value) AndAlso VerifyValue(Value)
        End Function

        ''' <summary>
        ''' When the XML element is named "ChoiceList", it is deserialized into a
        ''' DefinitionChoiceList.
        ''' </summary>
        <XmlElement("ChoiceList", GetType(DefinitionChoiceList))>
        Public Property Choices As DefinitionChoicesBase

        ''' <summary>
        ''' The XML attribute "Flags"; it is the inherited FieldFlags that IsReadOnly, IsRequired and
        ''' the other checks read.
        ''' </summary>
        <XmlAttribute>
        Public Property Flags As FieldFlags
            Get
                Return FieldFlags
            End Get
            Set(value As FieldFlags)
                FieldFlags = value
            End Set
        End Property

        <XmlAttribute>
        Public Property NoValue As NoValueBehaviors = NoValueBehaviors.NoWarning

        <XmlAttribute>
        Public Property ValueType As ValueTypes = ValueTypes.SingleValue

        Private _Demo As DefinitionExample

        <XmlElement("Demo")>
        Public Property Demo As DefinitionExample
            Get
                Return _Demo
            End Get
            Set(value As DefinitionExample)
                _Demo = value
                ' Links the example back to its owning field, so the example can refer to the
                ' field that holds it.
                _Demo.SourceField = Me
            End Set
        End Property

        Public Property DefaultValueGenerator As pelnevio.todoService.Behaviors.UniqIDGenerator = Nothing

        Public Overridable Function GetDemoValue() As Object
            Return Nothing
        End Function
        Public Overrides Function ToString() As String
            Return MyBase.ToString()
        End Function

        Public MustOverride Function SerializeToString(value As Object) As String

        Protected MustOverride Function _DeSerializeFromJToken(token As JToken) As Object

        ''' <summary>
        ''' The text is parsed as JSON first, so a plain string must be JSON-quoted. Unlike
        ''' DeSerializeFromJToken, there is no empty check and no catch here, so parse errors
        ''' propagate to the caller.
        ''' </summary>
        Public Function DeSerializeFromString(value As String) As Object

            Return _DeSerializeFromJToken(JsonConvert.DeserializeObject(Of JToken)(value))
        End Function


        ''' <summary>
        ''' Tries the cheapest route first: Nothing, then an exact type match, then TryCastTo, and
        ''' finally a text round trip through DeSerializeFromString. The last step can throw when
        ''' the text is not valid JSON.
        ''' </summary>
        Public Overridable Function ConvertValue(from As Object) As Object
            If from Is Nothing Then Return Nothing
            If from.GetType.Equals(DotNetType) Then Return from
            Dim result As Object = Nothing
            If Helpers.TryCastTo(from, DotNetType, result) Then Return result
            Return DeSerializeFromString(from.ToString)
        End Function
        Public ReadOnly Property IsNumeric As Boolean
            Get
                Return _GetIsNumeric()
            End Get
        End Property

        Protected Overridable Function _GetIsNumeric() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Empty tokens and failed parses both return Nothing, so a caller cannot tell them apart.
        ''' Failures are logged, not thrown.
        ''' </summary>
        Public Function DeSerializeFromJToken(token As JToken) As Object
            Try
                If token.IsNullOrEmpty Then Return Nothing
                Return _DeSerializeFromJToken(token)
            Catch ex As Exception
                log.Warn(ex, "Error while deserializing")
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' A field is a leaf, so it can resolve only its own ID.
        ''' </summary>
        Public Overrides Function GetDefinitionByID(id As String) As DefinitionBase
            If Me.ID = id Then Return Me
            Return Nothing
        End Function


        Public Overridable ReadOnly Property DefaultEditorType As EditorTypes = EditorTypes.SingleLineText
        Public Overridable ReadOnly Property DefaultViewerType As ViewerTypes = ViewerTypes.SingleLineText


        Public Overridable Property Formatter As InOutFormatter = Nothing


        ''' <summary>
        ''' Nothing is turned into "" here, so _FormatValue implementations never receive Nothing
        ''' through this path.
        ''' </summary>
        Public Function FormatValue(value As Object) As String
            If value Is Nothing Then Return ""
            Return _FormatValue(value)
        End Function
        Protected MustOverride Function _FormatValue(value As Object) As String

        ''' <summary>
        ''' Equality is on Path text. The hash below calls the overridden GetHashCode, which hashes
        ''' that same text, so equal fields always get equal hashes.
        ''' </summary>
        Public Overloads Function Equals(x As DefinitionFieldBase, y As DefinitionFieldBase) As Boolean Implements IEqualityComparer(Of DefinitionFieldBase).Equals
            Return x.Path.ToString = y.Path.ToString()
        End Function

        Public Overloads Function GetHashCode(obj As DefinitionFieldBase) As Integer Implements IEqualityComparer(Of DefinitionFieldBase).GetHashCode
            Return obj.GetHashCode()
        End Function

        ''' <summary>
        ''' Any exception while reading either Path is treated as inequality.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Try
                If obj Is Nothing OrElse Not TypeOf (obj) Is DefinitionFieldBase Then Return False

                Return Path.ToString = CType(obj, DefinitionFieldBase).Path.ToString()
            Catch
                Return False
            End Try
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Path.ToString().GetHashCode()
        End Function

        <XmlAttribute>
        Public Property Link As String

        Private Shared Property _Missing As DefinitionFieldBase

        ''' <summary>
        ''' Created on first use and then shared, so every caller gets the same placeholder
        ''' instance.
        ''' </summary>
        Public Shared ReadOnly Property Missing As DefinitionFieldBase
            Get
                If _Missing Is Nothing Then
                    _Missing = New DefinitionMissingField()
                End If
                Return _Missing
            End Get
        End Property

        ''' <summary>
        ''' The options default to None, so callers can omit them.
        ''' </summary>
        Public Overloads Function Match(objectValue As Object, withValue As String, matchType As MatchTypes, Optional matchOptions As MatchOptions = MatchOptions.None) As Boolean

            Return _Match(objectValue, withValue, matchType, matchOptions)

        End Function

        Protected MustOverride Function _Match(objectValue As Object, withValue As String, matchType As MatchTypes, matchOptions As MatchOptions) As Boolean


        ''' <summary>
        ''' By default a field contributes no elements to XML export.
        ''' </summary>
        Public Overridable Function GetXElements(value As Object, options As XMLExportOptions) As IEnumerable(Of XElement)
            Return Enumerable.Empty(Of XElement)
        End Function

        Public ReadOnly Property IsHighlighted As Boolean
            Get
                ' The Reminder flag also counts as highlighted, so IsReminder implies
                ' IsHighlighted.
                Return FieldFlags.HasFlag(FieldFlags.Highlighted) OrElse FieldFlags.HasFlag(FieldFlags.Reminder)
            End Get
        End Property

        Public ReadOnly Property IsRequired As Boolean
            Get
                Return FieldFlags.HasFlag(FieldFlags.Required)
            End Get
        End Property


        Public ReadOnly Property IsReminder As Boolean
            Get
                Return FieldFlags.HasFlag(FieldFlags.Reminder)
            End Get
        End Property

        ''' <summary>
        ''' The parent is set before the import. OriginProjectID is copied over before Import runs,
        ''' and the imported list then replaces the original. A list with an empty or unset Source
        ''' is left as it is.
        ''' </summary>
        Protected Friend Overrides Async Function OnInitialize(calledFrom As DefinitionBase) As Task(Of Boolean)
            SetParent(calledFrom)
            If Choices IsNot Nothing AndAlso Choices.Source <> "" Then
                Choices.OriginProjectID = OriginProjectID
                Choices = Await Choices.Import(Loader)
            End If
            Return True
        End Function
    End Class

    ''' <summary>
    ''' A placeholder field, reached through DefinitionFieldBase.Missing. It formats values as plain
    ''' text, deserializes everything to Nothing, and matches every filter, so it excludes nothing.
    ''' </summary>
    Public Class DefinitionMissingField
        Inherits DefinitionFieldBase
        Public Sub New()
            MyBase.New(FrameworkDataTypes.MissingType)
        End Sub

        Public Overrides Function SerializeToString(value As Object) As String
            If value Is Nothing Then Return ""
            Return value.ToString()
        End Function

        Public Overrides Function GetXElements(value As Object, options As XMLExportOptions) As IEnumerable(Of XElement)
            Return Enumerable.Empty(Of XElement)
        End Function

        Protected Overrides Function _DeSerializeFromJToken(token As JToken) As Object
            Return Nothing
        End Function

        Protected Overrides Function _FormatValue(value As Object) As String
            Return SerializeToString(value)
        End Function

        Protected Overrides Function _Match(objectValue As Object, withValue As String, matchType As MatchTypes, matchOptions As MatchOptions) As Boolean
            Return True
        End Function
    End Class

    ''' <summary>
    ''' A placeholder for a non-field definition. It resolves no IDs, reports MissingType, and
    ''' serializes to an empty JSON object.
    ''' </summary>
    Public Class DefinitionMissing
        Inherits DefinitionBase
        Public Sub New()
        End Sub

        Public Overrides Function GetDefinitionByID(ID As String) As DefinitionBase
            Return Nothing
        End Function

        Public Overrides ReadOnly Property DataType As FrameworkDataTypes
            Get
                Return FrameworkDataTypes.MissingType
            End Get
        End Property
        Public Overrides Function ToJson() As String
            Return "{}"
        End Function
    End Class

    <XmlRoot("Remove")>
    Public Class DefinitionRemove
        Inherits DefinitionWithItems
    End Class
    ''' <summary>
    ''' Serialized as a "Field" element of type "Remove". The parameterless constructor defaults the
    ''' data type to MissingType.
    ''' </summary>
    <XmlRoot("Field"), XmlType("Remove")>
    Public Class DefinitionRemoveField
        Inherits DefinitionFieldBase
        Public Sub New()
            MyBase.New(FrameworkDataTypes.MissingType)
        End Sub
        Public Sub New(DataType As FrameworkDataTypes)
            MyBase.New(DataType)
        End Sub
        Public Overrides Function SerializeToString(value As Object) As String
            Throw New NotImplementedException()
        End Function


        Protected Overrides Function _DeSerializeFromJToken(token As JToken) As Object
            Throw New NotImplementedException()
        End Function

        Protected Overrides Function _FormatValue(value As Object) As String
            Throw New NotImplementedException()
        End Function

        Protected Overrides Function _Match(objectValue As Object, withValue As String, matchType As MatchTypes, matchOptions As MatchOptions) As Boolean
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
