' Produces random demo values for a field, configured from XML with bounds, example strings, an
' empty percentage and a source that is either the examples or the owning field's choices. Each
' GetExampleValue overload first asks EmptyValue whether the value should stay empty. If so, it
' returns False and leaves the ByRef argument untouched. Otherwise it writes a value and returns
' True. SourceField is not serialized, so code must set it before the choices source is used.
Imports System.Xml.Serialization
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Enumerations

Namespace Definition
    Public Class DefinitionExample

#Region "Properties"

        <XmlAttribute("Min")>
        Public Property DemoMin As Integer = 0

        <XmlAttribute("Max")>
        Public Property DemoMax As Integer = 0

        Private _Examples As List(Of String)

        <XmlElement("ex", GetType(String))>
        Public Property Examples As List(Of String)
            Get
                ' Created on first access, so callers and deserialization never receive Nothing.
                If _Examples Is Nothing Then _Examples = New List(Of String)
                Return _Examples
            End Get
            Set(value As List(Of String))
                _Examples = value
            End Set
        End Property

        <XmlAttribute("Empty")>
        Public Property EmptyPercentage As Integer = 0

        <XmlAttribute("Source")>
        Public Property DemoSource As DemoSources = DemoSources.Examples

        <XmlIgnore>
        Public Property SourceField As DefinitionFieldBase

#End Region

#Region "Query and Manipulation Methods"

        ''' <summary>
        ''' A positive EmptyPercentage decides alone: with 30, a draw from 1 to 100 at or below 30
        ''' means empty. Otherwise an empty example list or choice list forces an empty result.
        ''' </summary>
        Private Function EmptyValue() As Boolean
            If EmptyPercentage > 0 Then Return Helpers.RandomNumber(1, 100) <= EmptyPercentage
            If (DemoSource = DemoSources.Choices AndAlso SourceField.Choices.Entries.Count = 0) OrElse
                (DemoSource = DemoSources.Examples AndAlso Examples.Count = 0) Then
                Return True
            End If
            Return False
        End Function

        Public Function GetExampleValue(ByRef value As String) As Boolean
            If EmptyValue() Then Return False
            ' Repeats the emptiness checks because EmptyValue skips them when EmptyPercentage is
            ' positive; without this, an empty list would be indexed.
            If (DemoSource = DemoSources.Choices AndAlso SourceField.Choices.Entries.Count = 0) OrElse
                (DemoSource = DemoSources.Examples AndAlso Examples.Count = 0) Then Return False
            If DemoSource = DemoSources.Examples Then
                value = Examples(Helpers.RandomNumber(0, Examples.Count - 1))
            Else
                ' Reads choices through SourceField, so it fails if SourceField was not set.
                value = SourceField.Choices.Entries(Helpers.RandomNumber(0, SourceField.Choices.Entries.Count - 1)).ChoiceValue
            End If
            Return True
        End Function

        Public Function GetExampleValue(ByRef value As Long) As Boolean
            If EmptyValue() Then Return False
            ' With both bounds left at their default of 0, the value is always 0.
            value = Helpers.RandomNumber(DemoMin, DemoMax)
            Return True
        End Function

        Public Function GetExampleValue(ByRef value As DateTime) As Boolean
            If EmptyValue() Then Return False
            ' Subtracts a random number of whole days and keeps the current time of day; for
            ' example, Min 0 and Max 30 gives a moment within the last 30 days.
            value = DateTime.Now.Subtract(New TimeSpan(Helpers.RandomNumber(DemoMin, DemoMax), 0, 0, 0))
            Return True
        End Function

#End Region

    End Class
End Namespace
