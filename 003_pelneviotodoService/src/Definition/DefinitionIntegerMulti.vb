' Describes an integer field that holds several values at once as a List(Of Long). Comma-separated
' text, JSON arrays, JSON strings and single integers are all turned into that list. When the
' field has choices, formatting and XML export map each number to its choice text or its choice
' elements. Matching tests the list against one or several numbers, and the default editor depends
' on how the choices are presented and how many there are. Failures in formatting, matching and
' export are logged through the shared logger and answered with a fallback value.
Imports pelnevio.Common.CSharpExtensions
Imports pelnevio.Common.Logging
Imports pelnevio.todoService.Definition.Expressions
Imports pelnevio.todoService.Enumerations
Imports pelnevio.todoService.Syrenia.Expressions
Imports Newtonsoft.Json.Linq

Namespace Definition
<Xml.Serialization.XmlRoot("Field")>
<Xml.Serialization.XmlType("MultiInt")>
Public Class DefinitionIntegerMulti
    Inherits DefinitionField(Of List(Of Long))

    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger())

    Public Overrides Function _GetFieldTypeName() As String
        Return "MultiInt"
    End Function

#Region "New"
    Public Sub New()
        MyBase.New(FrameworkDataTypes.CollectionType)
    End Sub

    Public Overrides Function SerializeToString(value As Object) As String
        Throw New NotImplementedException
    End Function

    Public Overrides Function ConvertValue(from As Object) As Object
        ' Comma-separated text such as "1,2,3" becomes the list 1, 2, 3. A part that is not a
        ' number makes Long.Parse throw, and so does the single empty part of an empty string.
        ' Other inputs go to the base conversion.
        If TypeOf from Is String Then
            Return (CStr(from).Split(","c)).
                    ToList.
                    Select(Function(S) Long.Parse(S)).
                    ToList
        End If
        Return MyBase.ConvertValue(from)
    End Function


    Public Overrides ReadOnly Property DotNetType As Type
        Get
            Return GetType(List(Of Long))
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultValue As Object
        Get
            ' A new list is created on every read, so callers never share or change one default
            ' instance.
            Return New List(Of Long)
        End Get
    End Property

    Protected Overrides Function _DeSerializeFromJToken(token As JToken) As Object
        Dim result As New List(Of Long)

        ' Arrays, comma-separated strings and a single integer each yield a list. Any other token
        ' type, such as null, yields an empty list.
        If token.Type = JTokenType.Array Then
            For Each tokenEntry In token.Value(Of JArray)
                result.Add(tokenEntry.Value(Of Long))
            Next
            Return result
        End If
        If token.Type = JTokenType.String Then
            Dim stringValues = token.Value(Of String).Split(",")
            Return stringValues.Select(Function(stringValue) Long.Parse(stringValue)).ToList
        End If

        If token.Type = JTokenType.Integer Then
            result.Add(token.Value(Of Long))
        End If

        Return result
    End Function


#End Region

    Protected Overrides Function _FormatValue(value As Object) As String
        Try
            Dim result As New List(Of String)

            ' Both lists of numbers and comma-separated strings are accepted. When choices are
            ' present, each number is replaced by its choice text; otherwise its digits are kept.
            ' Any other value produces an empty string.
            If TypeOf value Is IEnumerable(Of Long) Then
                For Each longValue As Long In CType(value, IEnumerable(Of Long))
                    If Choices IsNot Nothing AndAlso Choices.Entries.Count > 0 Then
                        result.Add(Choices.GetTextByValue(longValue.ToString))
                    Else
                        result.Add(longValue.ToString)
                    End If
                Next
            ElseIf TypeOf value Is String Then
                For Each singleValue In CStr(value).Split(",")
                    If Choices IsNot Nothing AndAlso Choices.Entries.Count > 0 Then
                        result.Add(Choices.GetTextByValue(singleValue.Trim))
                    Else
                        result.Add(singleValue.Trim)
                    End If
                Next
            End If

            ' The list is reversed before joining, so the values 1, 2, 3 without choices are shown
            ' as "3,2,1".
            result.Reverse()
            Return String.Join(",", result.ToArray)
        Catch ex As Exception
            log.Warn("Error while deserializing IntMulti")
            Return Nothing
        End Try
    End Function

    Protected Overrides Function _Match(objectValue As Object, withValue As String, matchType As MatchTypes, matchOptions As MatchOptions) As Boolean
        Try
            ' Converting through JArray accepts any value Json.NET can serialize as an array of
            ' integers. Anything else throws and is logged below, which makes the match fail.
            Dim listValue As List(Of Long) = JArray.FromObject(objectValue).ToObject(Of List(Of Long))()

            Select Case matchType
                Case MatchTypes.Contains
                    Return listValue.Contains(Long.Parse(withValue))

                ' ContainsAny succeeds on the first number found, and ContainsAll fails on the
                ' first number missing. With no numbers to test, ContainsAny gives False and
                ' ContainsAll gives True.
                Case MatchTypes.ContainsAny
                    For Each testValue In MatchBase.ExplodeToLong(withValue, matchOptions)
                        If listValue.Contains(testValue) Then Return True
                    Next
                    Return False

                Case MatchTypes.ContainsAll
                    For Each testValue In MatchBase.ExplodeToLong(withValue, matchOptions)
                        If Not listValue.Contains(testValue) Then Return False
                    Next
                    Return True

                ' Other match types fall through and return False.
                Case Else
            End Select
        Catch ex As Exception
            log.Error(ex, "Matching")
        End Try
        Return False
    End Function

#Region "Editors"
    Public Overrides ReadOnly Property DefaultEditorType As EditorTypes
        Get
            ' Without choices, the numbers are typed in as text.
            If Choices Is Nothing Then Return EditorTypes.MultiIntChoiceListText
            Select Case Choices.Presentation
                Case ChoicePresentationOptions.SmartSearch
                    ' The cases are checked in order. Fewer entries than
                    ' MULTI_CHOICE_DROPDOWN_BREAKPOINT shows a value list, fewer than
                    ' MULTI_CHOICE_SMARTSEARCH_BREAKPOINT shows a dropdown, and any larger count
                    ' falls back to the text editor.
                    Select Case Choices.Entries.Count
                        Case < DefinitionCollection.MULTI_CHOICE_DROPDOWN_BREAKPOINT : Return EditorTypes.MultiIntChoiceList
                        Case < DefinitionCollection.MULTI_CHOICE_SMARTSEARCH_BREAKPOINT : Return EditorTypes.MultiIntChoiceListDropDown
                        Case Else : Return EditorTypes.MultiIntChoiceListText
                    End Select

                Case ChoicePresentationOptions.DropDown : Return EditorTypes.MultiIntChoiceListDropDown
                Case ChoicePresentationOptions.ValueList : Return EditorTypes.MultiIntChoiceList

                Case Else
                    Return EditorTypes.MultiIntChoiceListText
            End Select
        End Get
    End Property
#End Region

    Public Overrides Function GetXElements(value As Object, options As XMLExportOptions) As IEnumerable(Of Xml.Linq.XElement)
        Try
            Dim result As New List(Of Xml.Linq.XElement)

            If TypeOf value Is IEnumerable(Of Long) Then
                For Each longValue As Long In CType(value, IEnumerable(Of Long))
                    ' With choices, each number expands into the XML elements of its matching
                    ' choice, looked up by the number's text. Without choices, a plain Val element
                    ' is written.
                    If Choices IsNot Nothing AndAlso Choices.Entries.Count > 0 Then
                        result.AddRange(Choices.GetChoiceByValue(longValue.ToString).GetXElements)
                    Else
                        result.Add(New Xml.Linq.XElement("Val", longValue))
                    End If
                Next
            ElseIf TypeOf value Is String Then
                For Each singleValue In CStr(value).Split(",")
                    If Choices IsNot Nothing AndAlso Choices.Entries.Count > 0 Then
                        result.AddRange(Choices.GetChoiceByValue(singleValue.ToString).GetXElements)
                    Else
                        result.Add(New Xml.Linq.XElement("Val", singleValue))
                    End If
                Next
            End If

            Return result
        Catch ex As Exception
            log.Warn("Error while deserializing IntMulti")
            Return {New Xml.Linq.XElement("ExportError", ex.Message)}
        End Try
    End Function

End Class
End Namespace
