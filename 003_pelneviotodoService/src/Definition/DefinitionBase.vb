' Defines the shared base for definition nodes that form a parent-linked tree, plus a dotted path
' type used to address them. Each node keeps a parent link set by SetParent. OriginProjectID,
' Loader, ObjectDefinition, RootDefinition and Path walk that link upward to inherit or locate
' values. Copies and persistence go through XML serialization, so members marked XmlIgnore,
' including the parent link, exist only in memory. Init must supply the shared path helper before
' DirectPath, and so the JSON summary, carries a real path; until then DirectPath is empty.
Imports System.Threading.Tasks
Imports System.Xml.Serialization
Imports pelnevio.Common.Utilities
Imports Newtonsoft.Json
Imports pelnevio.todoService.Enumerations

Namespace Definition

    Public MustInherit Class DefinitionBase
        Inherits ResourceBase
        Implements IPathProvider(Of String)

        Protected Sub New()

        End Sub

        <Xml.Serialization.XmlAttribute("OnChanged")>
        Public Property OnChangedScript As String = ""

        ''' <summary>
        ''' Shared by all definitions; stays Nothing until Init runs.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()>
        Private Shared Property DefinitionPathHelper As IPathHelper(Of String)

        ''' <summary>
        ''' Call once before DirectPath is needed, since every instance reads this shared helper.
        ''' </summary>
        Public Shared Sub Init(pathHelper As IPathHelper(Of String))
            DefinitionPathHelper = pathHelper
        End Sub

        ''' <summary>
        ''' Only the text before the first asterisk is used, as an ID prefix: "ab*cd" matches any ID
        ''' starting with "ab", and "*" matches any non-null ID. Without an asterisk the ID must
        ''' equal matchString exactly. A Nothing matchString throws.
        ''' </summary>
        Public Function IsLike(matchString As String) As Boolean
            If matchString.Contains("*") Then
                Dim asplit = matchString.Split("*"c)
                Return ID IsNot Nothing AndAlso ID.StartsWith(asplit(0))
            Else
                Return ID = matchString
            End If
        End Function

        ''' <summary>
        ''' Registers this type and ResourceBase with XMLHelper when the class is first used.
        ''' </summary>
        Shared Sub New()
            XMLHelper.Register(Of DefinitionBase)(New Type() {GetType(DefinitionBase), GetType(ResourceBase)})
        End Sub

        ''' <summary>
        ''' This acts as an async constructor:
        ''' </summary>
        Protected Friend Overridable Function OnInitialize(calledFrom As DefinitionBase) As Task(Of Boolean)
            ' Initialize passes Me here, and SetParent ignores a parent equal to itself, so a
            ' direct Initialize leaves the existing parent unchanged; only a call from another
            ' definition reparents this one.
            SetParent(calledFrom)
            Return Task.FromResult(True)
        End Function

        ''' <summary>
        ''' Callback applied to a definition during RecursiveCall; rec carries the walk's shared
        ''' state.
        ''' </summary>
        Public Delegate Sub ItemOperationDelegate(Definition As DefinitionBase, rec As RecursinatorBase)

        Public MustOverride Function GetDefinitionByID(ID As String) As DefinitionBase

        ''' <summary>
        ''' This version checks only this definition and returns Nothing when its label differs.
        ''' </summary>
        Public Overridable Function FindFirstDefinitionByLabel(label As String) As DefinitionBase
            If Me.Label = label Then Return Me
            Return Nothing
        End Function

#Region "Data Typing"

        Public MustOverride ReadOnly Property DataType() As FrameworkDataTypes

        Public Overridable ReadOnly Property DefaultValue As Object
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property DefaultViewValue As Object
            Get
                Return Nothing
            End Get
        End Property

#End Region

        Public MustOverride Function ToJson() As String

        ''' <summary>
        ''' Builds the JSON by string interpolation; extra is inserted right after the DirectPath
        ''' value, so it must begin with a comma, e.g. , "X":1. For an Abstract labeled Name with ID
        ''' n this gives { "DefinitionType":"Abstract", "Label":"Name", "Id":"n", "DirectPath":"" }
        ''' before Init.
        ''' </summary>
        Public Shared Function ExtractJson(def As DefinitionBase, typeName As String, Optional extra As String = "") As String

            Return $"{{ ""DefinitionType"":""{typeName}"", ""Label"":""{def.Label}"", ""Id"":""{def.ID}"", ""DirectPath"":""{def.DirectPath}""{extra} }}"
        End Function

        ''' <summary>
        ''' Maps a framework data type to the CLR type used for storage. Date and Time both become
        ''' Date, Real and Exact both become Double, and Int becomes Long. Any type not listed falls
        ''' back to String.
        ''' </summary>
        Public Shared Function GetDBType(imType As FrameworkDataTypes) As Type
            Select Case imType
                Case FrameworkDataTypes.BinaryType
                    Return GetType(Object)
                Case FrameworkDataTypes.DateType
                    Return GetType(Date)
                Case FrameworkDataTypes.TimeType
                    Return GetType(Date)
                Case FrameworkDataTypes.TextType, FrameworkDataTypes.LongTextType
                    Return GetType(String)
                Case FrameworkDataTypes.RealType
                    Return GetType(Double)
                Case FrameworkDataTypes.ExactType
                    Return GetType(Double)
                Case FrameworkDataTypes.IntType
                    Return GetType(Long)
                Case FrameworkDataTypes.CollectionType
                    Return GetType(IEnumerable(Of String))
                Case FrameworkDataTypes.SingularDateRangeType
                    Return GetType(IntDateRange)
                Case Else
                    Return GetType(String)
            End Select
        End Function

        <Xml.Serialization.XmlAttribute("Ord")>
        Public Property OrderIndex As String = ""

#Region "New UI"

        <Xml.Serialization.XmlAttribute>
        Public Property DefaultDisplayStyle As SubObjectDisplayStyles = SubObjectDisplayStyles.DefaultStyle

        <Xml.Serialization.XmlAttribute("Condition")>
        Public Property Condition As String

        ''' <summary>
        ''' This was only used in defining or overiding the existing labels in the UI prior to 2.0
        ''' </summary>
        <Xml.Serialization.XmlAttribute>
        Public Property DisplayName As String = ""

        '''<summary>
        '''  All New fields. The Templates can be specific to a type. By default each type should have a standardized Edit Template, and a standardized View Template.
        '''</summary>
        <Xml.Serialization.XmlAttribute>
        Public Property CustomEditTemplate As String = ""
        <Xml.Serialization.XmlAttribute>
        Public Property CustomViewTemplate As String = ""
        '''<summary>
        '''  This is a copy of the generator in the class, but it allows the individual def to override the usual one. This should be used sparingly, but I think I allowed for it.
        '''</summary>
        <Xml.Serialization.XmlAttribute>
        Public Property ViewModelGenerator As String = ""

#End Region

        <Xml.Serialization.XmlAttribute>
        Public Property ItemSize As ItemSizes = ItemSizes.NormalSize

        <Xml.Serialization.XmlAttribute>
        Public Property EditItemSize As ItemSizes = ItemSizes.NormalSize

        <Xml.Serialization.XmlAttribute("Default")>
        Public Property DefinitionDefault As String = ""


        ''' <summary>
        ''' Built lazily for this instance's runtime type and cached in _Serializer; a failure is
        ''' rethrown with the original as inner exception.
        ''' </summary>
        Private ReadOnly Property Serializer As Xml.Serialization.XmlSerializer
            Get
                Try
                    If _Serializer Is Nothing Then _Serializer = GetSerializer(Me.GetType())
                Catch ex As Exception
                    Throw New Exception("Could not get Serializer", ex)
                End Try
                Return _Serializer
            End Get
        End Property
        Private _Serializer As Xml.Serialization.XmlSerializer


        ''' <summary>
        ''' Uses a serializer built from T, DefinitionBase and the supplied assemblies.
        ''' </summary>
        Public Shared Function Serialize(Of T As DefinitionBase)(source As T, assemblies As IEnumerable(Of Reflection.Assembly)) As String
            Return XMLHelper.SerializeToString(source, XMLHelper.GetSerializer(GetType(T), GetType(DefinitionBase), assemblies))
        End Function


        ''' <summary>
        ''' Both overloads delegate to XMLHelper.DeserializeFromString(Of T).
        ''' </summary>
        Public Shared Function Deserialize(Of T As DefinitionBase)(rawXML As String) As T
            Return XMLHelper.DeserializeFromString(Of T)(rawXML)
        End Function

        Public Shared Function Deserialize(Of T As DefinitionBase)(rawXML As String, assemblies As IEnumerable(Of Reflection.Assembly)) As T
            Return XMLHelper.DeserializeFromString(Of T)(rawXML)
        End Function


        ''' <summary>
        ''' Puts the assembly that called this method, followed by modelAssembly, in the
        ''' serializer's assembly list.
        ''' </summary>
        Friend Shared Function GetSerializer(T As System.Type, modelAssembly As Reflection.Assembly) As Xml.Serialization.XmlSerializer
            Return XMLHelper.GetSerializer(T, GetType(DefinitionBase), New Reflection.Assembly() {Reflection.Assembly.GetCallingAssembly(), modelAssembly})
        End Function

        Friend Shared Function GetSerializer(T As System.Type) As Xml.Serialization.XmlSerializer
            Return XMLHelper.GetSerializer(T, GetType(DefinitionBase), New Reflection.Assembly() {Reflection.Assembly.GetCallingAssembly()})
        End Function

        ''' <summary>
        ''' Falls back through the parent chain: an empty value here returns the nearest ancestor's
        ''' non-empty value, or "" when no ancestor has one.
        ''' </summary>
        <XmlIgnore>
        Public Overrides Property OriginProjectID As String
            Get
                If MyBase.OriginProjectID = "" Then
                    If Me.ParentDefinition IsNot Nothing Then
                        Return Me.ParentDefinition.OriginProjectID
                    Else
                        Return ""
                    End If
                Else
                    Return MyBase.OriginProjectID
                End If
            End Get
            Set(value As String)
                MyBase.OriginProjectID = value
            End Set
        End Property

        ''' <summary>
        ''' Inherited like OriginProjectID: a locally set loader wins, otherwise the parent's is
        ''' used recursively, and the root yields Nothing.
        ''' </summary>
        <XmlIgnore>
        Public Property Loader() As IResourceProvider
            Get
                If _Loader IsNot Nothing Then
                    Return _Loader
                ElseIf Me.ParentDefinition IsNot Nothing Then
                    Return Me.ParentDefinition.Loader
                Else
                    Return Nothing
                End If
            End Get
            Set(value As IResourceProvider)
                _Loader = value
            End Set
        End Property
        Private _Loader As IResourceProvider

        <XmlIgnore>
        Public Property RawXML As String
        <XmlIgnore>
        Public Property SourcePath As String
        ''' <summary>
        ''' Derived from SourcePath with Path.GetDirectoryName, e.g. "defs/a.xml" gives "defs"; a
        ''' Nothing SourcePath yields Nothing.
        ''' </summary>
        <XmlIgnore>
        Public ReadOnly Property SourceDirectory As String
            Get
                Return System.IO.Path.GetDirectoryName(SourcePath)
            End Get
        End Property

        ''' <summary>
        ''' Assigned only through SetParent or SetParentRecursive. It is excluded from XML and JSON,
        ''' so it is absent after deserialization or cloning.
        ''' </summary>
        <XmlIgnore()>
        <JsonIgnore()>
        Public ReadOnly Property ParentDefinition As DefinitionBase

        ''' <summary>
        ''' Overridable hook; this version only sets this node's parent. Like SetParent, it refuses
        ''' to make a definition its own parent, and a Nothing parent throws on the Equals call.
        ''' </summary>
        Protected Friend Overridable Sub SetParentRecursive(parent As DefinitionBase)
            If Not parent.Equals(Me) Then
                Me._ParentDefinition = parent
            End If


        End Sub
        Protected Friend Sub SetParent(parent As DefinitionBase)
            If Not parent.Equals(Me) Then
                Me._ParentDefinition = parent
            End If
        End Sub


        ''' <summary>
        ''' Walks upward for the nearest DefinitionObject whose ID differs from this definition's
        ''' ID, so a DefinitionObject never returns itself. The walk stops, returning Nothing, at a
        ''' node with no parent or whose parent has the same ID as it. Example: field name under
        ''' object person returns person.
        ''' </summary>
        <XmlIgnore>
        Public ReadOnly Property ObjectDefinition As DefinitionObject
            Get
                Dim foundDef As DefinitionBase = Nothing
                foundDef = Me
                While True

                    If foundDef.ID <> ID AndAlso TypeOf foundDef Is DefinitionObject Then
                        Return DirectCast(foundDef, DefinitionObject)

                    ElseIf foundDef.ParentDefinition IsNot Nothing AndAlso foundDef.ParentDefinition.ID <> foundDef.ID Then
                        foundDef = foundDef.ParentDefinition
                    Else
                        Return Nothing
                    End If
                End While
            End Get
        End Property


        ''' <summary>
        ''' Climbs until a node has no parent or its parent shares its ID. It then returns that node
        ''' as a DefinitionCollection, or Nothing if the node is another type.
        ''' </summary>
        <XmlIgnore()>
        Public ReadOnly Property RootDefinition As DefinitionCollection
            Get
                Dim foundDef As DefinitionBase = Nothing
                foundDef = Me
                While True

                    If foundDef.ParentDefinition Is Nothing OrElse foundDef.ParentDefinition.ID = foundDef.ID Then
                        Return TryCast(foundDef, DefinitionCollection)
                    Else
                        foundDef = foundDef.ParentDefinition
                    End If
                End While
            End Get
        End Property
        <XmlIgnore()>
        Public Property ResolvedFrom As DefinitionBase

        <XmlAttribute()>
        Public Property NewIDSeed As String = ""

        ''' <summary>
        ''' This version applies the operation only to this definition, first recording it as rec's
        ''' CurrentDefinition so the operation can read it.
        ''' </summary>
        Public Overridable Sub RecursiveCall(ItemOperation As ItemOperationDelegate, rec As RecursinatorBase)
            If rec IsNot Nothing Then rec.CurrentDefinition = Me
            ItemOperation(Me, rec)
        End Sub

        ''' <summary>
        ''' Uses the recursinator's own _ItemOperation as the callback.
        ''' </summary>
        Public Sub RecursiveCall(rec As ClosedRecursinatorBase)
            RecursiveCall(AddressOf rec._ItemOperation, rec)
        End Sub

        ''' <summary>
        ''' Assumes rec is a PrintRecursinator; any other type throws InvalidCastException.
        ''' </summary>
        Private Shared Sub PrettyPrintItem(def As DefinitionBase, rec As RecursinatorBase)
            DirectCast(rec, PrintRecursinator).AddLine(def.PrettyPrint)
        End Sub

        ''' <summary>
        ''' Collects one PrettyPrint line for each definition that RecursiveCall visits, then
        ''' returns the accumulated text.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim rec As New PrintRecursinator("")
            Me.RecursiveCall(AddressOf PrettyPrintItem, rec)
            Return rec.ToString
        End Function

        ''' <summary>
        ''' Appends Label and ID to ResourceBase's ToString text, e.g. ": Name (n)".
        ''' </summary>
        Public Overridable Function PrettyPrint() As String
            Return MyBase.ToString & ": " & $"{Label} ({ID})"
        End Function


        ''' <summary>
        ''' Prefixes the seed to the current ID: seed "copy_" and ID "n" give "copy_n".
        ''' </summary>
        Friend Sub NewID(seed As String)
            ID = seed & ID
        End Sub

        Private Shared Function CreateClone(Of T As DefinitionBase)(source As T) As T
            Dim serializedItem As String = XMLHelper.SerializeToString(source)
            Dim test = XMLHelper.DeserializeFromString(Of T)(serializedItem)
            Return test
        End Function

        ''' <summary>
        ''' Deep copy by XML round trip through this instance's cached serializer. Members marked
        ''' XmlIgnore, such as the parent, loader, RawXML and SourcePath, are not carried over, so
        ''' the clone starts detached. Any failure surfaces as ArgumentException.
        ''' </summary>
        Public Function GetClone() As DefinitionBase
            Try
                Dim clone As DefinitionBase
                Using writer As New System.IO.StringWriter()
                    Serializer.Serialize(writer, Me)
                    Using reader As New System.IO.StringReader(writer.ToString)
                        clone = DirectCast(Serializer.Deserialize(reader), DefinitionBase)
                    End Using
                End Using
                Return clone
            Catch ex As Exception
                Throw New ArgumentException("Could not create clone", ex)
            End Try
        End Function

        Private _IDPathString As String = ""
        ''' <summary>
        ''' Cache for Path, filled on first read.
        ''' </summary>
        Dim _IDPath As DefinitionPath

        ''' <summary>
        ''' Together with PathParent this lets the path helper walk from a node up to the root.
        ''' </summary>
        Public Function GetPathSegment() As String Implements IPathProvider(Of String).GetPathSegment
            Return Me._GetPathSegment()
        End Function

        Public Function PathParent() As IPathProvider(Of String) Implements IPathProvider(Of String).PathParent
            Return Me.ParentDefinition
        End Function

        ''' <summary>
        ''' Segment is the ID with a leading dot, e.g. ID name gives ".name".
        ''' </summary>
        Protected Overridable Function _GetPathSegment() As String
            Return "." & ID
        End Function

        ''' <summary>
        ''' Empty until Init supplies a helper; otherwise the helper builds the path, reaching the
        ''' root through PathParent links.
        ''' </summary>
        Public Overridable ReadOnly Property DirectPath As String

            Get
                If DefinitionPathHelper Is Nothing Then Return ""
                Return DefinitionPathHelper.GetPathToRoot(Me, False, False)
            End Get
        End Property


        ''' <summary>
        ''' Built once and cached as a copy of the parent's Path with this ID appended, e.g. parent
        ''' [person] and ID name give [person, name]. A parent with the same ID is treated as no
        ''' parent, giving [name]. Later changes to ID or parent do not update the cached value.
        ''' </summary>
        Public ReadOnly Property Path As DefinitionPath
            Get
                If _IDPath Is Nothing Then
                    If ParentDefinition IsNot Nothing AndAlso Me.ParentDefinition.ID <> Me.ID Then
                        _IDPath = New DefinitionPath(Me.ParentDefinition.Path)
                        _IDPath.AddNode(Me.ID)
                    Else
                        _IDPath = New DefinitionPath()
                        _IDPath.AddNode(Me.ID)
                    End If
                End If

                Return _IDPath
            End Get
        End Property


#Region "Async Stuff"

        ''' <summary>
        ''' Entry point for async setup; passes Me as calledFrom, so OnInitialize overrides see this
        ''' definition as the origin.
        ''' </summary>
        Public Async Function Initialize() As Task(Of Boolean)
            Return Await OnInitialize(Me)
        End Function


#End Region




    End Class


    ''' <summary>
    ''' Mostly, we want to ensure the path has an extra functions to not have to deal with all those little dots
    ''' </summary>
    Public Class DefinitionPath
        Inherits Path(Of String)

        Public Sub New()
            MyBase.New
        End Sub

        ''' <summary>
        ''' Splits on dots: "a.b.c" gives [a, b, c], and a leading dot as in ".a" gives an empty
        ''' first segment.
        ''' </summary>
        Public Sub New(path As String)
            MyBase.New(path.Split("."c))

        End Sub

        Public Sub New(p As Path(Of String))
            MyBase.New(p)

        End Sub

        Public Sub New(d As IEnumerable(Of String))
            MyBase.New(d)
        End Sub

        ''' <summary>
        ''' Single-node path holding the field's ID.
        ''' </summary>
        Public Sub New(def As DefinitionFieldBase)
            MyBase.New(New String() {def.ID})
        End Sub

        Public Class PathRecursinator
            Inherits ClosedRecursinatorBase

            Private paths As New List(Of DefinitionPath)

            Public Overrides Sub _ItemOperation(Definition As DefinitionBase, rec As RecursinatorBase)
            End Sub

        End Class

        Public Shared Function GetDefinitionPaths(def As DefinitionObject) As IEnumerable(Of DefinitionPath)
            Dim rets As New List(Of DefinitionPath)
            Dim r As New PathRecursinator()


            Return Nothing
        End Function


    End Class

End Namespace
