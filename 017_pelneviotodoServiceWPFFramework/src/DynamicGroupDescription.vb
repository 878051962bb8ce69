' Groups collection-view items with a caller-supplied delegate and orders the groups by their
' name's Order value, highest first.
Imports System.ComponentModel
Imports pelnevio.todoService.Common.Delegates

Public Class DynamicGroupDescription
    Inherits GroupDescription

    Dim _Delegate As GroupDescriptionDelegate

    Public Sub New(del As GroupDescriptionDelegate)
        _Delegate = del
        SortDescriptions.Add(
            New SortDescription("Name.Order", ListSortDirection.Descending))
    End Sub

    Public Overrides Function GroupNameFromItem(item As Object, level As Integer, culture As Globalization.CultureInfo) As Object
        ' Null items skip the delegate and get a null group name.
        If item Is Nothing Then
            Return Nothing
        Else
            Return _Delegate(item, level, culture)
        End If
    End Function
End Class
