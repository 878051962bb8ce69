' Describes one object in the definition tree, read from and written to XML through its attributes
' and written to JSON with its items wrapped under an "Object" entry. Its fields are found by
' walking the item tree with a private recursinator that tests each field against a predicate. The
' quick-search field list and the resolved .NET type are each worked out once and then kept. When
' a resource is imported, Inherit copies this object's set values onto the imported object, and a
' shared placeholder stands in for missing objects.
Imports System.Xml.Serialization
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Enumerations
Imports Newtonsoft.Json

Namespace Definition
<XmlRoot("Object")>
Public Class DefinitionObject
    Inherits DefinitionObjectBase

    ''' <summary>
    ''' Runs once, before the class is first used, and registers the type with XMLHelper, passing
    ''' DefinitionBase as the extra type.
    ''' </summary>
    Shared Sub New()
        XMLHelper.Register(Of DefinitionObject)(New Type() {GetType(DefinitionBase)})
    End Sub

    ''' <summary>
    ''' The XML attribute "Flags"; it is the inherited ObjectFlags that the object checks read.
    ''' </summary>
    <XmlAttribute>
    Public Property Flags As ObjectFlags
        Get
            Return ObjectFlags
        End Get
        Set(value As ObjectFlags)
            ObjectFlags = value
        End Set
    End Property

    <XMLAttribute("Class")>
    Public Property ClassName As String

    <XmlArrayItem("Command", GetType(DefinitionCommand))>
    Public Property ObjectCommands As List(Of DefinitionCommand)

    <XMLAttribute("Export")>
    Public Property ExportResourceNames As String

    Private _MainTabLabel As String = ""

    <XmlAttribute()>
    Public Property MainTabLabel As String
        Get
            ' An empty backing value falls back to Label, so the tab label is never blank while
            ' Label is set.
            If _MainTabLabel = "" Then
                Return Label
            End If
            Return _MainTabLabel
        End Get
        Set(value As String)
            _MainTabLabel = value
        End Set
    End Property

    ''' <summary>
    ''' With no predicate, every field matches. RecursiveCall drives the walk, and the fields come
    ''' back in the order the recursinator visits them.
    ''' </summary>
    Public Overloads Function GetFields(Optional pred As Predicate(Of DefinitionFieldBase) = Nothing) As IEnumerable(Of DefinitionFieldBase)
        If pred Is Nothing Then
            pred = Function(d)
                       Return True
                   End Function
        End If
        Dim c = New CollectFieldsRecursinator(pred)
        Me.RecursiveCall(c)
        Return c.CollectedFields
    End Function

    Private Class CollectFieldsRecursinator
        Inherits ClosedRecursinatorBase

        Private _Matcher As Predicate(Of DefinitionFieldBase)

        Sub New(matcher As Predicate(Of DefinitionFieldBase))
            _Matcher = matcher
        End Sub

        Public CollectedFields As New List(Of DefinitionFieldBase)

        Overrides Sub _ItemOperation(Definition As DefinitionBase, rec As RecursinatorBase)
            Dim fieldDef = TryCast(Definition, DefinitionFieldBase)

            ' Items that are not fields are ignored and are never passed to the matcher.
            If fieldDef IsNot Nothing Then
                If _Matcher.Invoke(fieldDef) Then
                    CollectedFields.Add(fieldDef)
                End If
            End If
        End Sub
    End Class

    Private _QuickSearchFields As IEnumerable(Of DefinitionFieldBase)
    Public Function QuickSearchFields() As IEnumerable(Of DefinitionFieldBase)
        ' Built on the first call only, so fields changed later are not reflected in the list.
        If _QuickSearchFields Is Nothing Then
            _QuickSearchFields = GetFields(Function(f)
                                               Return f.Flags.HasFlag(FieldFlags.QuickSearch)
                                           End Function)
        End If
        Return _QuickSearchFields
    End Function

    Public Overrides Function ToJson() As String
        Dim result = MyBase.ToJson()

        Return ExtractJson(Me, "Object", $",""Items"":{result}")
    End Function

    Public Overrides Sub Inherit(ImportedResource As ResourceBase)
        MyBase.Inherit(ImportedResource)

        ' This is an implicit conversion, so an imported resource that is not a DefinitionObject
        ' throws here.
        Dim ImportedObject As DefinitionObject = ImportedResource

        ' Zero flags and empty ClassName or DisplayName leave the imported values untouched, while
        ' DefaultDisplayStyle is always copied.
        If ObjectFlags = 0 Then
        Else
            ImportedObject.ObjectFlags = ObjectFlags
        End If

        If ClassName = "" Then
        Else
            ImportedObject.ClassName = ClassName
        End If

        If DisplayName = "" Then
        Else
            ImportedObject.DisplayName = DisplayName
        End If

        ImportedObject.DefaultDisplayStyle = DefaultDisplayStyle

    End Sub

    Dim _ReturnType As Type = Nothing

    Public Function GetDotNetType(ass As System.Reflection.Assembly) As Type
        Try

            If _ReturnType Is Nothing Then
                If ass Is Nothing Then
                    ass = System.Reflection.Assembly.GetEntryAssembly
                End If
                If ClassName <> "" Then
                    _ReturnType = ass.GetType(ClassName)
                    If _ReturnType Is Nothing Then
                        If RootDefinition.RootNamespace <> "" Then
                            ' The format arguments are reordered: the fixed prefix ({2}) comes
                            ' first, then the root namespace ({0}), then the class name ({1}).
                            _ReturnType = ass.GetType(String.Format("{2}.{0}.{1}", RootDefinition.RootNamespace, ClassName, "pelnevio.todoService.ServiceModel"))
                        End If
                    End If
                End If
                If _ReturnType Is Nothing AndAlso ParentDefinition IsNot Nothing AndAlso ParentDefinition.ObjectDefinition IsNot Nothing Then
                    _ReturnType = ParentDefinition.ObjectDefinition.GetDotNetType(ass)
                End If

            End If

            Return _ReturnType

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Shared _Missing As DefinitionObject
    Public Shared ReadOnly Property Missing As DefinitionObject
        Get
            ' Created lazily on first access and then shared by every caller.
            If _Missing Is Nothing Then
                _Missing = New DefinitionMissingObject
            End If
            Return _Missing
        End Get
    End Property

    ''' <summary>
    ''' A top-level object adds no segment to definition paths, while DefinitionSubObject returns
    ''' "." plus its ID.
    ''' </summary>
    Protected Overrides Function _GetPathSegment() As String
        Return ""
    End Function

End Class

Public Class DefinitionMissingObject
    Inherits DefinitionObject
    Public Sub New()
        Me.Label = "Fehlendes Objekt"
        Me.MDI_Icon = "alert-decagram-outline"
        Me.DisplayName = "Fehlendes Objekt"
    End Sub
End Class

End Namespace
