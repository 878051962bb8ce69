' Defines two XML-named grouping descriptions. One is a sort direction that defaults to ascending;
' the other is a date group that truncates values to a resolution and labels them.
Imports pelnevio.Common.Structures
Imports pelnevio.Common.Utilities

Namespace Behaviors
<Xml.Serialization.XmlType("Sorting")>
Public Class SortDescriptionBase
    Inherits GroupDescriptionBase
    <Xml.Serialization.XmlAttribute>
    Public Property Direction As System.ComponentModel.ListSortDirection = ComponentModel.ListSortDirection.Ascending
End Class

<Xml.Serialization.XmlType("DateGroup")>
Public Class DateGroup
    Inherits GroupDescriptionBase(Of Date)

    <Xml.Serialization.XmlAttribute>
    Public Property Resolution As DateResolutions = DateResolutions.Day

    ''' <summary>
    ''' A null input yields the default Date value instead of failing. Any other input is converted
    ''' with CDate and cut down to Resolution.
    ''' </summary>
    Protected Overrides Function _Reduce(inputDate As Object) As Date
        If inputDate Is Nothing Then Return Nothing
        Return CDate(inputDate).ReduceTo(Resolution)
    End Function

    ''' <summary>
    ''' A non-empty FormatString takes precedence over the resolution-based label.
    ''' </summary>
    Protected Overrides Function _Format(inputDate As Date) As String
        If FormatString <> "" Then Return inputDate.ToString(FormatString)
        Return inputDate.FormatTo(Resolution)
    End Function
End Class
End Namespace
