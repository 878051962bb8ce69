' Root object of a "Definitions" XML document. It holds the definition items inherited from
' DefinitionWithItems, the command definitions, and default mail and date/time format settings.
' The shared constructor registers the base types with XMLHelper before any instance is used.
' Lookups filter Items by type and ID, and Contains caches the IDs it has found. Prepare links
' every node to its parent and should run before code that relies on those links. The framework
' user definition is searched once and then cached.
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Base.Models
Imports pelnevio.todoService.Enumerations
Imports System.Xml.Serialization
Imports pelnevio.todoService.Syrenia
Imports Newtonsoft.Json

Namespace Definition
    <XmlRoot("Definitions")>
    Public Class DefinitionCollection
        Inherits DefinitionWithItems
#Region "Constants"
        Friend Const MULTI_CHOICE_DROPDOWN_BREAKPOINT As Integer = 4
        Friend Const MULTI_CHOICE_SMARTSEARCH_BREAKPOINT As Integer = 5
#End Region

#Region "Properties"

        <XmlAttribute> Public Property RootNamespace As String
        <XmlAttribute> Public Property Version As String
        <XmlAttribute> Public Property DefaultBccEmail As String
        <XmlAttribute> Public Property DefaultSenderEmail As String
        <XmlAttribute> Public Property DefaultSenderName As String
        Public Property DefaultDateFormatString As String = ""
        Public Property DefaultTimeFormatString As String = ""
        Public Property DefaultDateTimeFormatString As String = ""

#End Region

#Region "Constructors"


        ''' <summary>
        ''' Overrides only to delegate, so the JSON output is exactly the base implementation's.
        ''' </summary>
        Public Overrides Function ToJson() As String
            Return MyBase.ToJson()
        End Function

#End Region


#Region "Query and Manipulation Methods"

        Shared Sub New()
            ' Each call registers a type together with the types listed after it; a shared
            ' constructor runs once, before the first use of the class.
            XMLHelper.Register(Of DefinitionCollection)({GetType(DefinitionBase), GetType(DefinitionWithItems)})
            XMLHelper.Register(Of DefinitionWithItems)({GetType(DefinitionBase)})
            XMLHelper.Register(Of DefinitionAbstract)({GetType(DefinitionBase)})
        End Sub

        ''' <summary>
        ''' Holds only IDs that were found; a miss is not cached and rescans Items on every call.
        ''' </summary>
        Private _KnownDefinitions As List(Of String)

        ''' <summary>
        ''' For example, the first Contains("Task") scans Items and records "Task", so a second call
        ''' returns True from the cache without scanning.
        ''' </summary>
        Public Function Contains(definitionID As String) As Boolean

            If _KnownDefinitions Is Nothing Then _KnownDefinitions = New List(Of String)
            If _KnownDefinitions.Contains(definitionID) Then Return True
            If Items.Any(Function(d) d.ID = definitionID) Then
                _KnownDefinitions.Add(definitionID)
                Return True
            End If
            Return False

        End Function

        Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())


        Public Function GetAbstract(id As String) As DefinitionAbstract
            For Each item In Items
                ' Returns the first item that is both a DefinitionAbstract and has this ID; with
                ' no match the result is Nothing.
                If TypeOf item Is DefinitionAbstract AndAlso item.ID = id Then Return item
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Takes a comma-separated list of patterns. For example, "Task,Project" returns each
        ''' DefinitionObject whose IsLike accepts "Task" or "Project". Entries are not trimmed, so
        ''' "Task, Project" tests " Project". An empty string returns an empty list at once, and any
        ''' exception is logged as a warning and the results gathered so far are returned.
        ''' </summary>
        Public Function GetDefinitions(stringList As String) As IEnumerable(Of DefinitionObject)
            Dim result As New List(Of DefinitionObject)
            If stringList = "" Then Return result
            Try
                Dim list() As String = stringList.Split(",")
                For Each item In Items
                    If TypeOf item Is DefinitionObject AndAlso
                        (list.Count = 0 OrElse list.Any(Function(s) item.IsLike(s))) Then
                        result.Add(item)
                    End If
                Next

            Catch exc As Exception
                log.Warn(exc, "Could Not find Definitions {0}", Function() {stringList})
            End Try

            Return result

        End Function



        <XmlArrayItem("Command", GetType(DefinitionCommand))>
        Public Property ObjectCommands As List(Of DefinitionCommand)

        Public Function GetCommandDefinition(id As String) As DefinitionCommand
            ' If ObjectCommands was never filled this returns Nothing instead of throwing;
            ' otherwise it returns the first command with the ID, or Nothing.
            Return ObjectCommands?.Find(Function(com) com.ID = id)
        End Function

        Public Sub Prepare()
            ' Sets parent links through the whole tree, starting from this collection as the root.
            SetParentRecursive(Me)
        End Sub

        ''' <summary>
        ''' Initialized to True, and nothing in this class changes it.
        ''' </summary>
        Public ReadOnly Property HasUserDefinition As Boolean = True
        Private _FrameworkUserDefinition As DefinitionObject

        Public ReadOnly Property FrameworkUserDefinition As DefinitionObject
            Get
                ' When no definition carries RegisterFrameworkUser, the field stays Nothing and
                ' every later access searches again.
                If _FrameworkUserDefinition Is Nothing Then
                    _FrameworkUserDefinition = TryFindDefinition(Of DefinitionObject)(
                        Function(d) d.ObjectFlags.HasFlag(ObjectFlags.RegisterFrameworkUser))
                End If
                Return _FrameworkUserDefinition
            End Get
        End Property
#End Region

    End Class
End Namespace
