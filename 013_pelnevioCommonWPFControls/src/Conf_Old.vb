' XML-serializable model of the configuration file. It is a list of named sections, and each
' section holds entries written with a Key attribute and the value as element text. Both lookups
' and writes go through FindSection, which creates a missing section on demand, so even a read can
' add an empty section that a later save writes out.
Imports System.Xml.Serialization

<Serializable, XmlInclude(GetType(Section)), XmlInclude(GetType(Entry))>
Public Class Configuration

    Public Sub New()
        Sections = New List(Of Section)
    End Sub

    <XmlElement("Section", GetType(Section))>
    Public Property Sections As List(Of Section)

    Public Function GetValue(ContextID As String, key As String) As Object
        Return FindSection(ContextID).GetValue(key)
    End Function

    Private Function FindSection(SectionName As String) As Section
        For Each existingSection In Sections
            ' Section names are compared case-sensitively, and the first matching section is
            ' returned.
            If existingSection.Name = SectionName Then
                Return existingSection
            End If
        Next
        Dim newSection As New Section With {.Name = SectionName}
        Sections.Add(newSection)
        Return newSection
    End Function

    Public Sub AddEntry(ContextID As String, key As String, value As String)
        FindSection(ContextID).AddEntry(key, value)
    End Sub
End Class

<Serializable, XmlInclude(GetType(Entry))>
Public Class Section

    Public Sub New()
        Entries = New List(Of Entry)
    End Sub
    <XmlAttribute>
    Public Property Name As String
    <XmlElement("Entry", GetType(Entry))>
    Public Property Entries As List(Of Entry)
    Public Function GetValue(key As String) As Object
        For Each existingEntry In Entries
            ' An absent key returns Nothing, which Conf.GetValue and ConfigProxy treat as a signal
            ' to use the default.
            If existingEntry.Key = key Then Return existingEntry.Value
        Next
        Return Nothing
    End Function
    Public Sub AddEntry(Key As String, Value As String)
        For Each existingEntry In Entries
            If existingEntry.Key = Key Then
                existingEntry.Value = Value
                Return
            End If
        Next
        ' Scope mirrors the section name in memory only. XmlIgnore keeps it out of the file, so
        ' entries read from disk have no Scope.
        Entries.Add(New Entry With {.Key = Key, .Value = Value, .Scope = Name})
    End Sub
End Class

<Serializable>
Public Class Entry
    <XmlText>
    Public Property Value As String
    <XmlAttribute>
    Public Property Key As String
    <XmlIgnore>
    Public Property Scope As String
End Class
