' Defines a field holding a TimeSpan. The value is read from JSON through Json.NET, written as
' text through TimeSpan.ToString and shown in the default TimeSpan format. Demo values are counted
' in days.
Imports pelnevio.Common.Logging
Imports pelnevio.todoService.Enumerations
Imports pelnevio.todoService.Syrenia.Expressions
Imports Newtonsoft.Json.Linq

Namespace Definition
<Xml.Serialization.XmlRoot("Field")>
<Xml.Serialization.XmlType("TimeSpan")>
Public Class DefinitionTimeSpan
    Inherits DefinitionField(Of TimeSpan)

    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger())

    Protected Overrides Function _FormatValue(value As Object) As String
        Try
            ' Nothing converts to a zero TimeSpan here, while a value of another type throws and
            ' is reported as a formatting error.
            Dim viewTimeSpan As TimeSpan = value

            If Formatter IsNot Nothing Then
                Return "#Mit Formatter"
            Else
                Return viewTimeSpan.ToString
            End If

        Catch ex As Exception
            log.Warn("Error formatting TimeSpan")
            Return "#Fehler beim Formatieren"
        End Try
    End Function


    Public Overrides Function _GetFieldTypeName() As String
        Return "TimeSpan"
    End Function

    Protected Overrides Function _DeSerializeFromJToken(token As JToken) As Object
        Return token.ToObject(Of TimeSpan)
    End Function

    Public Sub New()
        MyBase.New(FrameworkDataTypes.TimeSpanType)
    End Sub

    Public Overrides Function SerializeToString(value As Object) As String
        ' TimeSpan.ToString uses the constant format, so one day and two hours becomes
        ' "1.02:00:00". Null and any other type throw ArgumentException.
        If TypeOf value Is TimeSpan Then
            Return value.ToString
        Else
            Throw New ArgumentException("The value provided is not of type TimeSpan")
        End If
    End Function

    Public Overrides Function GetDemoValue() As Object
        If Demo IsNot Nothing Then
            Dim tmpResult As Long
            ' The demo example is read as a whole number of days, so an example value of 3 yields
            ' a TimeSpan of three days. Without a demo or a usable example, the result is Nothing.
            If Demo.GetExampleValue(tmpResult) Then
                Return TimeSpan.FromDays(tmpResult)
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    Protected Overrides Function _Match(objectValue As Object, withValue As String, matchType As MatchTypes, matchOptions As MatchOptions) As Boolean
        Throw New NotImplementedException
    End Function


End Class
End Namespace
