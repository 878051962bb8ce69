' Turns a bound sequence into a list in which each item is followed by a DynamicGridItemSplitter
' numbered by that item's position.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Globalization

<ValueConversion(GetType(IEnumerable), GetType(IEnumerable))>
Public Class SplitItemsConverter
    Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim resultList As New List(Of Object)
        Dim i As Integer = 0
        For Each v In DirectCast(value, IEnumerable)
            resultList.Add(v)
            ' The index counts source items, not list entries. For A and B the result is A,
            ' splitter 0, B, splitter 1, so the last item also gets one.
            resultList.Add(New DynamicGridItemSplitter(i))
            i += 1
        Next
        Return resultList
    End Function


    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function


    Public Class SplitItem

    End Class

End Class
