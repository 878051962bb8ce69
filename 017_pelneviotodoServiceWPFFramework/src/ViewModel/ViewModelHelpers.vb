Imports System.Runtime.CompilerServices
Imports System.Security
Imports pelnevio.todoService.Common.Delegates

Namespace ViewModel
    ''' <summary>
    ''' Predicates combined for a collection view's Filter (LibraryBase).
    ''' </summary>
    Public Class PredicateHelpers
        ''' <summary>
        ''' True when both are true; the second is not asked when the first is false.
        ''' </summary>
        Public Shared Function [And](first As Predicate(Of Object), second As Predicate(Of Object)) As Predicate(Of Object)
            Return Function(o) first(o) AndAlso second(o)
        End Function
    End Class

    ''' <summary>
    ''' LibraryBase.SortBy: orders the rows of a
    ''' ListCollectionView (CustomSort) by the number the sort delegate gives each row, ascending.
    ''' </summary>
    Public Class DynamicSorter
        Implements IComparer

        Private ReadOnly _Sorter As SortDelegate

        Public Sub New(sorter As SortDelegate)
            _Sorter = sorter
        End Sub

        Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
            Return _Sorter(x).CompareTo(_Sorter(y))
        End Function
    End Class

    ''' <summary>
    ''' Extension methods of the view models.
    ''' </summary>
    Public Module ViewModelExtensions
        ''' <summary>
        ''' A Java time stamp (milliseconds since 1970-01-01 UTC) as local time.
        ''' </summary>
        <Extension>
        Public Function JavaTimeStampToDateTime(timestamp As Long) As Date
            Return DateTimeOffset.FromUnixTimeMilliseconds(timestamp).LocalDateTime
        End Function

        <Extension>
        Public Function ToSecureString(text As String) As SecureString
            Dim s As New SecureString()
            For Each c In If(text, "")
                s.AppendChar(c)
            Next
            s.MakeReadOnly()
            Return s
        End Function

        ''' <summary>
        ''' The awaited items followed by the given ones.
        ''' </summary>
        <Extension>
        Public Async Function MergeAsync(Of T)(source As Task(Of IEnumerable(Of T)), items As IEnumerable(Of T)) As Task(Of IEnumerable(Of T))
            Return (Await source).Concat(items).ToList()
        End Function

        ''' <summary>
        ''' The awaited items in the comparer's order.
        ''' </summary>
        <Extension>
        Public Async Function SortAsync(Of T)(source As Task(Of IEnumerable(Of T)), comparer As IComparer(Of T)) As Task(Of IEnumerable(Of T))
            Return (Await source).OrderBy(Function(x) x, comparer).ToList()
        End Function

        ''' <summary>
        ''' Puts the list in random order, in place.
        ''' </summary>
        <Extension>
        Public Sub Shuffle(Of T)(list As IList(Of T))
            For i = list.Count - 1 To 1 Step -1
                Dim j = pelnevio.Common.Utilities.Helpers.RandomNumber(0, i)
                Dim tmp = list(i)
                list(i) = list(j)
                list(j) = tmp
            Next
        End Sub
    End Module
End Namespace
