' Defines draggable, searchable editor text snippets, serialized to XML with the label as an
' attribute and the body as element text. EditorSnippets holds a list of them.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Xml.Serialization
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Common.ViewModel


Namespace ViewModel


Public Class EditorSnippet
    Implements IFindable
    <XmlText>
    Public Property Body As String
    <XmlAttribute>
    Public Property Label As String

    Public ReadOnly Property DragHandler As GongSolutions.Wpf.DragDrop.IDragSource = New TextDragHandler(Function() Body)

    ''' <summary>
    ''' Returns 1 when Label contains the search text ignoring case, otherwise 0; Body is not
    ''' searched.
    ''' </summary>
    Public Function Matches(pattern As SearchPattern) As Double Implements IFindable.Matches
        If Label.ToLower.Contains(pattern.UserProvidedSearchText.ToLower) Then
            Return 1
        Else
            Return 0
        End If
    End Function
End Class

Public Class EditorSnippets
    Public Property Snippets As List(Of EditorSnippet)

End Class

End Namespace
