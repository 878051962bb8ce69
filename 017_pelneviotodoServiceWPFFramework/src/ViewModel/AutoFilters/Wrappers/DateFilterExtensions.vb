Imports System.Runtime.CompilerServices

Namespace ViewModel.AutoFilters.Wrappers
    ''' <summary>
    ''' The date extensions of DateFilterWrapper: a date compared by day with bounds written in the current culture's short date
    ''' format, as DateFilter writes them. Bounds are inclusive.
    ''' </summary>
    Public Module DateFilterExtensions
        <Extension>
        Public Function Between(value As Date, dateLower As String, dateHigher As String) As Boolean
            Return value.After(dateLower) AndAlso value.Before(dateHigher)
        End Function

        <Extension>
        Public Function Before(value As Date, dateHigher As String) As Boolean
            Return value.Date <= Date.Parse(dateHigher).Date
        End Function

        <Extension>
        Public Function After(value As Date, dateLower As String) As Boolean
            Return value.Date >= Date.Parse(dateLower).Date
        End Function
    End Module
End Namespace
