' Builds an XML choice-list snippet from multiline text. GetText splits ListEntries into lines and
' turns each line into a Choice element whose Val depends on ListGenerationMode. Unless RawList is
' set, the choices are wrapped in a ChoiceList element carrying FieldIdentifier and FieldLabel.
' One counter is shared across all lines of a call, so numeric values rise in line order.
Imports pelnevio.Common.Utilities


Namespace ViewModel

Partial Public Class ListGenerator
    Inherits SnippetGeneratorBase

    Public Enum ListGenerationModes
        <System.ComponentModel.Description("Numerisch")>
        NumericLinear

        <System.ComponentModel.Description("Textwerte")>
        TextValues

        <System.ComponentModel.Description("Platzhalter")>
        Placeholder
    End Enum

    Private _ListEntries As String = ""
    Public Property ListEntries As String
        Get
            Return _ListEntries
        End Get
        Set(value As String)
            [Set](Function() ListEntries, _ListEntries, value)
        End Set
    End Property

    Private _ListGenerationMode As ListGenerationModes = ListGenerationModes.NumericLinear
    Public Property ListGenerationMode As ListGenerationModes
        Get
            Return _ListGenerationMode
        End Get
        Set(value As ListGenerationModes)
            [Set](Function() ListGenerationMode, _ListGenerationMode, value)
        End Set
    End Property

    Private _RawList As Boolean = True
    Public Property RawList As Boolean
        Get
            Return _RawList
        End Get
        Set(value As Boolean)
            [Set](Function() RawList, _RawList, value)
        End Set
    End Property

    Private Function GetListElementFromString(title As String, counter As IntCounter) As String
        ' In Placeholder mode, and in any mode not tested below, the value stays #. The counter
        ' only advances in NumericLinear mode.
        Dim id = "#"
        If ListGenerationMode = ListGenerationModes.TextValues Then
            id = title
        ElseIf ListGenerationMode = ListGenerationModes.NumericLinear Then
            id = counter.GetNext.ToString
        End If
        ' Both attributes are XML-escaped, so with TextValues a line A&B yields Val="A&amp;B"
        ' Text="A&amp;B".
        Return $"<Choice Val=""{System.Security.SecurityElement.Escape(id)}"" Text=""{System.Security.SecurityElement.Escape(title)}""/>"
    End Function

    Public Overrides Function GetText() As String
        Dim GeneratedText As New Text.StringBuilder
        If Not RawList Then GeneratedText.AppendLine($"<ChoiceList ID=""{System.Security.SecurityElement.Escape(FieldIdentifier)}"" Label=""{System.Security.SecurityElement.Escape(FieldLabel)}"" >")

        Dim counter As New IntCounter(1, 1)
        ' Splitting keeps empty items, so an empty ListEntries or a trailing newline still yields
        ' a Choice with empty Text. Lines separated only by a bare line feed stay joined in one
        ' entry.
        For Each entryText In ListEntries.Split({Environment.NewLine}, StringSplitOptions.None)
            GeneratedText.AppendLine(GetListElementFromString(entryText, counter))
        Next


        If Not RawList Then GeneratedText.AppendLine("</ChoiceList>")

        Return GeneratedText.ToString

    End Function

End Class

End Namespace
