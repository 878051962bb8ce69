' Provides a concrete choice list that reads its XML Choice elements as DefinitionChoiceBasic
' entries and searches them by display text.
Imports System.Xml.Serialization
Imports pelnevio.Common.Utilities
Imports System.Data.SqlClient

Namespace Definition
Public Class DefinitionChoiceList
    Inherits pelnevio.todoService.Definition.DefinitionChoicesBase

    <XmlElement("Choice", GetType(DefinitionChoiceBasic))>
    Public Overrides Property Entries As List(Of DefinitionChoiceBase)
        Get
            ' Creating the list on first read means callers and search never see Nothing.
            If _Entries Is Nothing Then _Entries = New List(Of DefinitionChoiceBase)
            Return _Entries
        End Get
        Set(value As List(Of DefinitionChoiceBase))
            _Entries = value
        End Set
    End Property
    Private _Entries As List(Of DefinitionChoiceBase)


    Protected Overrides Function _Search(searchOptions As Common.Utilities.SearchPattern) As IEnumerable(Of DefinitionChoiceBase)
        ' A case-insensitive substring match; only the search text is trimmed, and a blank search
        ' matches every entry.
        Return Me.Entries.Where(Function(Entry) Entry.ChoiceText.ToLower.Contains(searchOptions.UserProvidedSearchText.ToLower.Trim))
    End Function

    Public Enum DefaultEditors
        SmartSearch
        DropDown
        OpenList
    End Enum

End Class
End Namespace
