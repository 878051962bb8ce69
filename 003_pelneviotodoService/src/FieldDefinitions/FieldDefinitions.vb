' Concrete field descriptions, each of which turns into a property path string, plus supporting
' enums and a JSON formatting contract. The internal descriptions fix their id, label, path and
' default inclusion in their constructors. The others build the path from their own data, such as
' a back-reference's search path and source definition, or a field id. MissingFieldDescription
' labels an unresolved path and returns a bare dot as its path.
Namespace FieldDefinitions

''' <summary>
''' Lets the XML serializer read and write DocumentIDQuery and FullQuery instances in the SQLQuery
''' property, which is typed as QueryBase.
''' </summary>
<Xml.Serialization.XmlInclude(GetType(Behaviors.DocumentIDQuery)),
 Xml.Serialization.XmlInclude(GetType(Behaviors.FullQuery))>
Public Class BackReferenceDescription
    Inherits FieldDescriptionBase

    Private Const DEFAULT_PATH As String = ""
    Private _Path As String = DEFAULT_PATH
    Private _SourceDefinition As String
    Private _SearchPath As String
    Private _SQLQuery As Behaviors.QueryBase

    <Xml.Serialization.XmlAttribute("Path")>
    Public Property Path() As String
        Get
            ' An empty path is replaced by a new GUID on first read and kept, so later reads
            ' agree. Because VB compares Nothing as equal to an empty string, a Nothing path is
            ' replaced the same way.
            If _Path = DEFAULT_PATH Then _Path = Guid.NewGuid.ToString()
            Return _Path
        End Get
        Set(ByVal value As String)
            _Path = value
        End Set
    End Property

    <Xml.Serialization.XmlAttribute("Definition")>
    Public Property SourceDefinition() As String
        Get
            Return _SourceDefinition
        End Get
        Set(ByVal value As String)
            _SourceDefinition = value
        End Set
    End Property

    <Xml.Serialization.XmlAttribute("In")>
    Public Property SearchPath() As String
        Get
            Return _SearchPath
        End Get
        Set(ByVal value As String)
            _SearchPath = value
        End Set
    End Property

    Public Property SQLQuery() As Behaviors.QueryBase
        Get
            Return _SQLQuery
        End Get
        Set(ByVal value As Behaviors.QueryBase)
            _SQLQuery = value
        End Set
    End Property

    Public Function FullPath() As String
        Return $"{SearchPath}@{SourceDefinition}"
    End Function

    ''' <summary>
    ''' Wraps FullPath, so the example above becomes "BackRefQuery[Tasks@Project]".
    ''' </summary>
    Public Overrides Function GetPropertyPath() As String
        Return $"BackRefQuery[{FullPath()}]"
    End Function

End Class

Public Class DefinitionLabelDescription
    Inherits InternalFieldDescriptionBase

    Public Sub New()
        MyBase.New("todo_definition", "todo Kategorie", ".DisplayLabel", True)
    End Sub

End Class

Public Class DisplayNameDescription
    Inherits InternalFieldDescriptionBase

    Public Sub New()
        MyBase.New("todo_displayname", "Anzeigename", ".DisplayName", True)
    End Sub
End Class

Public Class IDDescription
    Inherits InternalFieldDescriptionBase

    Public Sub New()
        MyBase.New("todo_id", "todo ID", ".AsyncObjectID", False)
    End Sub
End Class

Public Class CreatedDescription
    Inherits InternalFieldDescriptionBase

    Public Sub New()
        MyBase.New("todo_created", "Zuletzt geändert", ".SourceViewObject.ChangeDate", True)
    End Sub

    ''' <summary>
    ''' Names a date-time cell template in place of the base default.
    ''' </summary>
    Protected Overrides Function DefaultTemplateName() As String
        Return "_DefaultDateTimeCellTemplate"
    End Function

End Class

Public Class CreatorDescription
    Inherits InternalFieldDescriptionBase

    Public Sub New()
        MyBase.New("todo_creator", "Erstellt/Bearbeitet von", ".SourceViewObject.TodoUser", False)
    End Sub

    Protected Overrides Function DefaultTemplateName() As String
        Return "_DefaultTodoUserCellTemplate"
    End Function
End Class

Public MustInherit Class InternalFieldDescriptionBase
    Inherits FieldDescriptionBase

    Private _IncludeByDefault As Boolean
    Private _PropertyPath As String

    ''' <summary>
    ''' Set once by the constructor. DefinitionLabel, DisplayName and Created pass True, while ID
    ''' and Creator pass False.
    ''' </summary>
    Public ReadOnly Property IncludeByDefault() As Boolean
        Get
            Return _IncludeByDefault
        End Get
    End Property

    ''' <summary>
    ''' FieldID and Label are set through the base class after MyBase.New. The path stays private
    ''' and is returned unchanged by GetPropertyPath.
    ''' </summary>
    Protected Sub New(id As String, labelText As String, propertyPath As String, includeDefault As Boolean)
        MyBase.New()
        _IncludeByDefault = includeDefault
        FieldID = id
        Label = labelText
        _PropertyPath = propertyPath
    End Sub

    Public Overrides Function GetPropertyPath() As String
        Return _PropertyPath
    End Function

End Class

Public Class MissingFieldDescription
    Inherits FieldDescriptionBase

    Public Sub New()
        MyBase.New()
        Label = "#Unbekanntes Feld"
    End Sub

    ''' <summary>
    ''' Appends the path the description was created for, so the label shows which field could not
    ''' be found.
    ''' </summary>
    Public Sub New(path As String)
        MyBase.New()
        Label = "#Fehlt: " & path
    End Sub


    ''' <summary>
    ''' Returns "." rather than a member path, unlike the other descriptions in this file.
    ''' </summary>
    Public Overrides Function GetPropertyPath() As String
        Return "."
    End Function

End Class

Public Class SubFieldDescription
    Inherits FieldDescription


    ''' <summary>
    ''' With a Path of "Notes" this gives "SubValue[Notes]", and GetMatchPath below gives "-Notes".
    ''' </summary>
    Public Overrides Function GetPropertyPath() As String
        Return $"SubValue[{Path}]"
    End Function

    Public Overrides Function GetMatchPath() As String
        Return "-" & Path
    End Function
End Class

Public Class DynamicDataFieldDescription
    Inherits DynamicDataTypeFieldDescriptionBase


    ''' <summary>
    ''' Indexes by FieldID, not Path: a FieldID of "due" gives "FieldValue[due]".
    ''' </summary>
    Public Overrides Function GetPropertyPath() As String
        Return $"FieldValue[{FieldID}]"
    End Function
End Class

''' <summary>
''' Bit flags, so options combine: Asc Or Group is 2 + 8 = 10.
''' </summary>
<Flags>
Public Enum FieldOptions
    None = 0
    Hidden = 1
    Asc = 2
    Desc = 4
    Group = 8
    [ReadOnly] = 16
End Enum

''' <summary>
''' Converts between stored JSON values and view values for a JSONFieldBase. Only the JSON-to-view
''' direction and string formatting are asynchronous.
''' </summary>
Public Interface ICustomJSONFieldFormatter
    Function JSONValueToViewValueAsync(field As JSONFieldBase, jsonValue As Object) As Task(Of Object)
    Function ViewValueToJSONValue(field As JSONFieldBase, viewValue As Object) As Object
    Function ToFormattedStringAsync(field As JSONFieldBase, value As Object) As Task(Of String)
End Interface

Public Enum SortDirection
    None = 0
    Ascending = 1
    Descending = 2
End Enum

End Namespace
