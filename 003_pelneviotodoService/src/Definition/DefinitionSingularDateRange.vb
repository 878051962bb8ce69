' Defines a field whose value is an IntDateRange, kept as JSON rather than as a string and holding
' a Ranges list of integer-keyed DateRange pairs. The field carries date flags through ITimeFlags
' and starts with no flags. It reads its value back from the Ranges property of a JSON object and
' shows it through the range's own text. When matching it accepts every value.
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Definition.Expressions
Imports pelnevio.todoService.Enumerations
Imports pelnevio.todoService.Syrenia.Expressions
Imports Newtonsoft.Json.Linq

Namespace Definition
<Xml.Serialization.XmlRoot("Field")>
<Xml.Serialization.XmlType("IntDateRange")>
Public Class DefinitionSingularDateRange
    Inherits DefinitionField(Of IntDateRange)
    Implements ITimeFlags

    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger())

    Public Overrides Function _GetFieldTypeName() As String
        Return "IntDateRange"
    End Function

    Private _DefaultViewerType As ViewerTypes = ViewerTypes.IntDateRangeViewer

    Public Overrides ReadOnly Property DefaultViewerType As ViewerTypes
        Get
            Return _DefaultViewerType
        End Get
    End Property

    Public Property DateFlags As DateFieldFlags Implements ITimeFlags.DateFlags

#Region "New, Deserialize, Format, Match"
    Public Sub New()
        MyBase.New(FrameworkDataTypes.SingularDateRangeType)
        DateFlags = DateFieldFlags.NoFlags
    End Sub

    ' eine Serialisierung als String ist hier nicht vorgesehen, da das Serialisierungsformat hier JSON ist und in der Feld-Definition bei CalcFields direkt abgespeichert wird.
    Public Overrides Function SerializeToString(value As Object) As String
        Throw New NotImplementedException
    End Function

    Protected Overrides Function _DeSerializeFromJToken(token As JToken) As Object
        Dim result As New IntDateRange

        ' Only tokens with child values are read, and their Ranges property is converted to pairs
        ' of integer and DateRange. If that fails, the empty IntDateRange created above is
        ' returned unchanged.
        If token.HasValues Then
            ' für Version < 0.5.2
            Try
                result.Ranges = CType(token.Value(Of JArray)("Ranges"), JToken).ToObject(Of List(Of KeyValuePair(Of Integer, DateRange)))
            Catch ex As Exception
            End Try
        End If

        Return result
    End Function

    Protected Overrides Function _FormatValue(value As Object) As String
        Try
            ' Null shows as empty text, an IntDateRange as its own ToString, and any other type as
            ' the fixed text "Wrong Type". Exceptions become an error text that includes their
            ' message.
            If value Is Nothing Then Return ""

            If TypeOf value Is IntDateRange Then Return value.ToString

            Return "Wrong Type"
        Catch ex As Exception
            Return "#Fehler beim Formatieren: " & ex.Message
        End Try
    End Function

    Protected Overrides Function _Match(objectValue As Object, withValue As String, matchType As MatchTypes, matchOptions As MatchOptions) As Boolean
        Return True
    End Function
#End Region

#Region "Editors"
    Public Overrides ReadOnly Property DefaultValue As Object
        Get
            ' The default is the JSON form of an empty IntDateRange, not the object itself.
            Return JToken.FromObject(New IntDateRange)
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultEditorType As EditorTypes
        Get
            Return EditorTypes.IntDateRangeEditor
        End Get
    End Property

#End Region


End Class
End Namespace
