' Holds a set of choice entries with ordering, extendability and presentation settings. It looks
' entries up by value, renders them as a JSON fragment and answers searches through an event.
' Derived classes supply the entry list and the _Search filter; TriggerSearch wraps the matches
' and raises SearchCompleted synchronously.
Imports pelnevio.Common.Utilities

Namespace Definition
<System.Serializable()>
Public MustInherit Class DefinitionChoicesBase
    Inherits ResourceBase
    Implements ISearchable

#Region "Public properties"
    <Xml.Serialization.XmlIgnore>
    Public MustOverride Property Entries As List(Of DefinitionChoiceBase)

    <Xml.Serialization.XmlAttribute>
    Public Property Order As pelnevio.todoService.Enumerations.ChoiceOrderOptions = Enumerations.ChoiceOrderOptions.Definition

    <Xml.Serialization.XmlAttribute>
    Public Property Extendability As pelnevio.todoService.Enumerations.ChoiceOptions = Enumerations.ChoiceOptions.Restricted

    <Xml.Serialization.XmlAttribute>
    Public Property Presentation As pelnevio.todoService.Enumerations.ChoicePresentationOptions = Enumerations.ChoicePresentationOptions.SmartSearch
#End Region


    ''' <summary>
    ''' A linear scan that returns the text of the first entry with a matching value; an unknown
    ''' value or a missing list gives an empty string rather than Nothing.
    ''' </summary>
    Public Function GetTextByValue(choiceValue As String) As String
        If Me.Entries Is Nothing Then Return ""
        For Each Entry As DefinitionChoiceBase In Me.Entries
            If Entry.ChoiceValue = choiceValue Then Return Entry.ChoiceText
        Next
        Return ""
    End Function

    Public Function GetChoiceByValue(choiceValue As String) As DefinitionChoiceBase
        If Me.Entries Is Nothing Then Return Nothing
        For Each Entry As DefinitionChoiceBase In Me.Entries
            If Entry.ChoiceValue = choiceValue Then Return Entry
        Next
        Return Nothing
    End Function

    <Xml.Serialization.XmlAttribute>
    Public Property AllowSearchInField As Boolean = False

    Public Function ToJson() As String

        ' An empty list yields no fragment at all, so the caller's JSON stays unchanged.
        If Me.Entries.Count = 0 Then

            Return ""

        Else

            ' JsonConvert.ToString quotes and escapes each field and writes Nothing as an empty
            ' string, so value "1" with text "One" becomes {"value": "1","text": "One"}.
            Dim items = String.Join(",", Me.Entries.Select(Function(Entry) String.Format("{{""value"": {0},""text"": {1}}}", Newtonsoft.Json.JsonConvert.ToString(If(Entry.ChoiceValue, "")), Newtonsoft.Json.JsonConvert.ToString(If(Entry.ChoiceText, "")))))

            ' The leading comma lets the fragment be appended after the existing properties of an
            ' object.
            Return String.Format(",""Choices"":[{0}]", items)

        End If

    End Function

    Protected MustOverride Function _Search(searchOptions As SearchPattern) As IEnumerable(Of DefinitionChoiceBase)
#Region "SearchCompleted event"
    Public Event SearchCompleted As ISearchable.SearchCompletedEventHandler Implements ISearchable.SearchCompleted
    Public Sub TriggerSearch(SearchOptions As SearchPattern) Implements ISearchable.TriggerSearch
        Dim args As New SearchCompletedEventArgs
        For Each res In _Search(SearchOptions)
            args.Results.Add(New SearchResult With {.ResultData = res})
        Next
        ' Raised once per search, even when no entry matched.
        RaiseEvent SearchCompleted(Me, args)
    End Sub

    Public Sub TriggerSearch(SearchOptions As SearchPattern, token As String) Implements ISearchable.TriggerSearch
        ' The token is ignored.
        TriggerSearch(SearchOptions)
    End Sub
#End Region

    Public Sub OnRegister(service As ISearchService) Implements ISearchable.OnRegister

    End Sub

End Class
End Namespace
