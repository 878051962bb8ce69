' Defines a field whose value is a list of value-and-weight pairs of 64-bit integers. Pairs travel
' as text of the form "value:weight" joined by commas. SerializeToString writes this text, and
' ConvertValue and string JSON tokens read it back through SingleChoiceFromString, while JSON
' arrays map straight to SingleChoice objects. For display, the value is looked up in Choices and
' the weight in the separate Weights list. Matching supports only Contains, which tests the values
' and ignores the weights.
Imports pelnevio.Common.Logging
Imports pelnevio.todoService.Enumerations
Imports pelnevio.todoService.Syrenia.Expressions
Imports Newtonsoft.Json.Linq

Namespace Definition
    ''' <summary>
    ''' This Field stores pairs of numbers - values with weights.
    ''' 
    ''' This can be used eg. along with a Task field that offers numbered Tasks, 
    ''' so the percentages of the Effort that accrues to each Task can be documented.
    ''' </summary>
    <Xml.Serialization.XmlRoot("Field")> _
    <Xml.Serialization.XmlType("MultiIntWeighted")>
    Public Class DefinitionIntegerMultiWeighted
        Inherits DefinitionField(Of List(Of DefinitionIntegerMultiWeighted.SingleChoice))

        Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)

        Public Overrides Function _GetFieldTypeName() As String
            Return "MultiIntWeighted"
        End Function

        Public Sub New()
            MyBase.New(FrameworkDataTypes.IntType)
        End Sub


        ''' <summary>
        ''' Read from the XML element WeightList as a DefinitionChoiceList; it labels the weights
        ''' when formatting.
        ''' </summary>
        <Xml.Serialization.XmlElement("WeightList", GetType(DefinitionChoiceList))> _
        Public Property Weights As DefinitionChoicesBase

        Public Overrides Function ConvertValue(from As Object) As Object
            If TypeOf from Is String Then
                ' Each comma-separated part becomes one pair; empty text still yields one part, so
                ' "" gives a single 0:0 pair.
                Return CType(from, String).Split(",").ToList _
                .Select(Function(S) SingleChoiceFromString(S)).ToList
            End If
            Return MyBase.ConvertValue(from)
        End Function

        Public Shared Function SingleChoiceToString(val As Int64, weight As Int64) As String
            ' A pair with value 0 is written as empty text and its weight is lost: pairs 0:5 and
            ' 3:50 serialize as ",3:50", which reads back as 0:0 and 3:50.
            If val = 0 Then Return ""

            Return $"{val}:{weight}"
        End Function

        Public Shared Function SingleChoiceFromString(source As String) As SingleChoice
            Try
                ' Parts beyond the second are ignored, so "1:2:3" gives 1:2; a part with no colon
                ' or with non-numeric text, such as "3" or "x:1", throws and yields a 0:0 pair.
                Dim p = source.Split(":")
                Return New SingleChoice With {.Value = Int64.Parse(p(0)), .Weight = Int64.Parse(p(1))}
            Catch ex As Exception
                Return New SingleChoice
            End Try
        End Function

        ''' <summary>
        ''' The "value:weight" pairs that ConvertValue reads back, comma-separated: "3:50,7:50".
        ''' </summary>
        Public Overrides Function SerializeToString(value As Object) As String
            If value Is Nothing Then Return ""
            Return String.Join(",", CType(value, IEnumerable(Of SingleChoice)).Select(Function(c) SingleChoiceToString(c.Value, c.Weight)))
        End Function

        Public Overrides ReadOnly Property DotNetType As Type
            Get
                Return GetType(List(Of SingleChoice))
            End Get
        End Property

        Public Overrides ReadOnly Property DefaultValue As Object
            Get
                Return New List(Of SingleChoice)
            End Get
        End Property

        Protected Overrides Function _DeSerializeFromJToken(token As JToken) As Object
            Dim L As List(Of SingleChoice) = New List(Of SingleChoice)

            ' Array items map to SingleChoice by their Value and Weight properties, a string goes
            ' through ConvertValue, and any other token type gives an empty list.
            If token.Type = JTokenType.Array Then
                For Each item As JToken In token.Value(Of JArray)
                    L.Add(item.ToObject(Of SingleChoice))
                Next

            ElseIf token.Type = JTokenType.String Then
                Return ConvertValue(token.Value(Of String))
            End If

            Return L
        End Function

        Protected Overrides Function _FormatValue(value As Object) As String
            Try
                Dim resultList = New List(Of String)

                If TypeOf value Is IEnumerable(Of SingleChoice) Then
                    For Each sv As SingleChoice In CType(value, IEnumerable(Of SingleChoice))
                        Dim S = ""
                        Dim W = ""

                        ' With no Choices entries the value side stays empty, and likewise the
                        ' weight side without Weights entries, so a pair can show as just ":".
                        If Choices IsNot Nothing AndAlso Choices.Entries.Count > 0 Then
                            S = Choices.GetTextByValue(sv.Value.ToString)
                        End If

                        If Weights IsNot Nothing AndAlso Weights.Entries.Count > 0 Then
                            W = Weights.GetTextByValue(sv.Weight.ToString)
                        End If
                        resultList.Add($"{S}:{W}")
                    Next
                End If

                Return String.Join(",", resultList.ToArray)
            Catch ex As Exception
                log.Warn("Error while formatting MultiIntWeighted")
                Return ""
            End Try
        End Function

        Protected Overrides Function _Match(objectValue As Object, withValue As String, matchType As MatchTypes, matchOptions As MatchOptions) As Boolean
            Try
                If matchType = MatchTypes.Contains Then
                    ' The value is round-tripped through a JSON array into a new list of pairs; a
                    ' pair matches when its Value equals withValue read as a Long, whatever its
                    ' weight. An unparsable withValue or another match type gives False.
                    Dim L = Newtonsoft.Json.Linq.JArray.FromObject(objectValue).ToObject(Of List(Of SingleChoice))
                    Return L.Any(Function(c) c.Value = Long.Parse(withValue))

                End If
            Catch ex As Exception
                log.Warn(ex, "Error Matching IntMultiWeighted")
            End Try

            Return False
        End Function


        Public Class SingleChoice
            Public Sub New()
                Value = 0
                Weight = 0
            End Sub
            Public Property Value As Int64
            Public Property Weight As Int64

        End Class

        Public Overrides ReadOnly Property DefaultEditorType As EditorTypes
            Get
                Return EditorTypes.MultiIntChoiceListWeightedArray
            End Get
        End Property

    End Class
End Namespace
