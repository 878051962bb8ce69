' Describes commands in the definitions XML. DefinitionCommand is a read-only field with no data
' type that is shown in the command viewer, and it carries start-up and debug flags, labels, a
' description and interaction prompts. Subclasses such as DefinitionScriptCommand are told apart
' in the XML by their XmlType names. Each value-handling override throws NotImplementedException,
' so a command must never be serialized, formatted or matched like a value field.
Imports System.Xml.Serialization
Imports pelnevio.todoService.Enumerations
Imports pelnevio.todoService.Syrenia.Expressions

Namespace Definition

    <XmlRoot("Command")>
    <XmlType("RunScript")>
    Public Class DefinitionScriptCommand
        Inherits DefinitionCommand
        <XmlAttribute> Public Property Script As String
    End Class
    <Serializable>
    <XmlRoot("Command")>
    Public Class DefinitionCommand
        Inherits DefinitionFieldBase

#Region "Constructors"

        Public Overrides ReadOnly Property DefaultViewerType As ViewerTypes = ViewerTypes.CommandViewer
        Public Sub New()
            ' A command holds no value, so it gets the missing type and is marked read-only so it
            ' is never edited.
            MyBase.New(FrameworkDataTypes.MissingType)
            _IsReadOnly = True
        End Sub

#End Region

#Region "Properties"

        <XmlAttribute>
        Public Property RunOnStartUp As Boolean = False

        <XmlAttribute>
        Public Property DebugOnly As Boolean = False

        ''' <summary>
        ''' The element name selects the interaction subclass and therefore its timeslot; for
        ''' example, a WhenRegretted element becomes AfterRegret.
        ''' </summary>
        <XmlArrayItem("Before", GetType(CommandInteractions.Before)),
        XmlArrayItem("AfterImmediate", GetType(CommandInteractions.AfterImmediate)),
        XmlArrayItem("WhenRegretted", GetType(CommandInteractions.AfterRegret)),
        XmlArrayItem("WhenCanceled", GetType(CommandInteractions.AfterCancel)),
        XmlArrayItem("Finally", GetType(CommandInteractions.AfterFinalize))>
        Public Property Interactions As List(Of CommandInteractionBase)

        Private _ShortLabel As String = ""
        <XmlAttribute>
        Private _LongLabel As String = ""

        ''' <summary>
        ''' Falls back to Label while unset. For example, with Label "Delete" and no ShortLabel,
        ''' this returns "Delete". Setting it back to "" restores the fallback.
        ''' </summary>
        <XmlAttribute>
        Public Property ShortLabel As String
            Get
                If _ShortLabel = "" Then Return Label
                Return _ShortLabel
            End Get
            Set(value As String)
                _ShortLabel = value
            End Set
        End Property

        ''' <summary>
        ''' Uses the same fallback to Label as ShortLabel when the stored value is empty.
        ''' </summary>
        Public Property LongLabel As String
            Get
                If _LongLabel = "" Then Return Label
                Return _LongLabel
            End Get
            Set(value As String)
                _LongLabel = value
            End Set
        End Property


        Public Property Description As String
#End Region

#Region "Query and Manipulation Methods"

        ''' <summary>
        ''' Calling any of these four overrides raises NotImplementedException.
        ''' </summary>
        Public Overrides Function SerializeToString(value As Object) As String
            Throw New NotImplementedException()
        End Function

        Protected Overrides Function _DeSerializeFromJToken(token As Newtonsoft.Json.Linq.JToken) As Object
            Throw New NotImplementedException()
        End Function

        Protected Overrides Function _FormatValue(value As Object) As String
            Throw New NotImplementedException()
        End Function

        Protected Overrides Function _Match(objectValue As Object, withValue As String, matchType As MatchTypes, matchOptions As MatchOptions) As Boolean
            Throw New NotImplementedException()
        End Function

#End Region

    End Class


End Namespace
