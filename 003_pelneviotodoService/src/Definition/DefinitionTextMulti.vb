' Defines a field whose value is a list of strings, optionally backed by a choice list. In text
' form the items are joined by commas: SerializeToString writes this text, and ConvertValue and
' string JSON tokens split it back, while JSON arrays are read item by item. Display and XML
' export replace each value with its choice when Choices has entries. StringMatch, shared within
' the assembly, tests list membership for Contains, ContainsAny and ContainsAll.
Imports pelnevio.Common.Logging
Imports pelnevio.todoService.Enumerations
Imports pelnevio.todoService.Syrenia.Expressions
Imports Newtonsoft.Json.Linq

Namespace Definition
    <Xml.Serialization.XmlRoot("Field")>
    <Xml.Serialization.XmlType("MultiText")>
    Public Class DefinitionTextMulti
        Inherits DefinitionField(Of List(Of String))

        Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)

        Public Sub New()
            MyBase.New(FrameworkDataTypes.CollectionType)
        End Sub

        Public Overrides Function _GetFieldTypeName() As String
            Return "MultiText"
        End Function

        Public Overrides Function ConvertValue(from As Object) As Object
            If TypeOf from Is String Then
                ' No trimming is done: "a, b" gives "a" and " b", and empty text gives one empty
                ' item.
                Return CType(from, String).Split(",").ToList
            End If
            Return MyBase.ConvertValue(from)
        End Function


        ''' <summary>
        ''' The comma-separated text that ConvertValue reads back: ["a","b"] gives "a,b".
        ''' </summary>
        Public Overrides Function SerializeToString(value As Object) As String
            If value Is Nothing Then Return ""
            Return String.Join(",", CType(value, IEnumerable(Of String)))
        End Function

        Public Overrides ReadOnly Property DefaultValue As Object
            Get
                Return New List(Of String)
            End Get
        End Property


        Protected Overrides Function _DeSerializeFromJToken(token As JToken) As Object
            Dim L As List(Of String) = New List(Of String)

            ' Array items are read as strings, a single string is split on commas, and any other
            ' token type gives an empty list.
            If token.Type = JTokenType.Array Then
                For Each item As JToken In token.Value(Of JArray)
                    L.Add(item.Value(Of String))
                Next
            ElseIf token.Type = JTokenType.String Then
                Return token.Value(Of String).Split(",").ToList
            End If


            Return L
        End Function

        Protected Overrides Function _FormatValue(value As Object) As String
            Try
                Dim resultList = New List(Of String)

                If value IsNot Nothing AndAlso TypeOf value Is IEnumerable(Of String) Then
                    For Each sv As String In CType(value, IEnumerable(Of String))

                        ' With choice entries each stored value is replaced by its text from
                        ' Choices; otherwise the value is shown as stored.
                        If Choices IsNot Nothing AndAlso Choices.Entries.Count > 0 Then
                            resultList.Add(Choices.GetTextByValue(sv))
                        Else
                            resultList.Add(sv)
                        End If
                    Next
                End If

                ' Display lists the items last first, so ["a","b"] shows as "b,a".
                resultList.Reverse()

                Return String.Join(",", resultList.ToArray)
            Catch ex As Exception
                log.Warn("Error while deserializing TextMulti")
                ' On failure a warning is logged and Nothing, not empty text, is returned.
                Return Nothing
            End Try

        End Function


        ''' <summary>
        ''' Any exception from StringMatch is logged as an error and counts as no match.
        ''' </summary>
        Protected Overrides Function _Match(objectValue As Object, withValue As String, matchType As MatchTypes, matchOptions As MatchOptions) As Boolean
            Try
                Return StringMatch(objectValue, withValue, matchType, matchOptions)
            Catch ex As Exception
                log.Error(ex, "Matching")
                Return False
            End Try
        End Function

        Friend Shared Function StringMatch(objectValue As Object, withValue As String, matchType As MatchTypes, matchOptions As MatchOptions) As Boolean

            ' The value is copied through a JSON array into a new list of strings, so a list or
            ' array of strings is accepted; List.Contains compares exactly and case-sensitively.
            Dim L = Newtonsoft.Json.Linq.JArray.FromObject(objectValue).ToObject(Of List(Of String))

            If matchType = MatchTypes.Contains Then
                Return L.Contains(withValue)
            End If

            If matchType = MatchTypes.ContainsAny Then
                ' MatchBase.ExplodeToStrings splits withValue into several values, and one present
                ' value is enough.
                For Each V As String In MatchBase.ExplodeToStrings(withValue, matchOptions)
                    If L.Contains(V) Then Return True
                Next
                Return False
            End If

            If matchType = MatchTypes.ContainsAll Then
                ' Every exploded value must be present; if withValue explodes to nothing the
                ' result is True.
                For Each V As String In MatchBase.ExplodeToStrings(withValue, matchOptions)
                    If Not L.Contains(V) Then Return False
                Next
                Return True
            End If

            ' Other match types never match.
            Return False
        End Function

        Public Overrides ReadOnly Property DotNetType As Type
            Get
                Return GetType(List(Of String))
            End Get
        End Property

        Public Overrides ReadOnly Property DefaultEditorType As EditorTypes
            Get
                ' Without a choice list the free-text list editor is used.
                If Choices Is Nothing Then Return EditorTypes.MultiTextChoiceListText
                Select Case Choices.Presentation
                    Case ChoicePresentationOptions.SmartSearch
                        ' Smart search chooses by the number of entries: below the drop-down
                        ' breakpoint a value list, below the smart-search breakpoint a drop-down,
                        ' otherwise text entry; the first case that fits wins.
                        Select Case Choices.Entries.Count
                            Case Is < DefinitionCollection.MULTI_CHOICE_DROPDOWN_BREAKPOINT
                                Return EditorTypes.MultiIntChoiceList
                            Case Is < DefinitionCollection.MULTI_CHOICE_SMARTSEARCH_BREAKPOINT
                                Return EditorTypes.MultiTextChoiceListDropDown
                            Case Else
                                Return EditorTypes.MultiTextChoiceListText
                        End Select

                    Case ChoicePresentationOptions.DropDown
                        Return EditorTypes.MultiTextChoiceListDropDown

                    Case ChoicePresentationOptions.ValueList
                        Return EditorTypes.MultiIntChoiceList

                    Case Else
                        Return EditorTypes.MultiTextChoiceListText
                End Select
            End Get
        End Property


        Public Overrides Function GetXElements(value As Object, options As XMLExportOptions) As IEnumerable(Of XElement)
            Try
                Dim result = New List(Of XElement)

                ' A list of strings or comma-separated text is exported; any other value, Nothing
                ' included, yields no elements.
                If TypeOf value Is IEnumerable(Of String) Then
                    For Each sv As String In CType(value, IEnumerable(Of String))
                        ' With choice entries each value exports its choice's elements; otherwise
                        ' it becomes a Val element, so "a,b" gives two Val elements.
                        If Choices IsNot Nothing AndAlso Choices.Entries.Count > 0 Then
                            result.AddRange(Choices.GetChoiceByValue(sv).GetXElements)
                        Else
                            result.Add(New XElement("Val", sv))
                        End If
                    Next
                ElseIf TypeOf value Is String Then
                    For Each sv As String In CType(value, String).Split(",")
                        If Choices IsNot Nothing AndAlso Choices.Entries.Count > 0 Then
                            result.AddRange(Choices.GetChoiceByValue(sv).GetXElements)
                        Else
                            result.Add(New XElement("Val", sv))
                        End If
                    Next
                End If

                Return result
            Catch ex As Exception
                log.Warn("Error while deserializing TextMulti")
                ' An error yields one ExportError element holding the exception message in place
                ' of partial results.
                Return {New XElement("ExportError", ex.Message)}
            End Try
        End Function
    End Class
End Namespace
