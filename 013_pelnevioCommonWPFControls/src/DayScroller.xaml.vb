' Handles calendar date clicks by rewriting a shared DateRanges selection. Each click clears the
' selection unless Alt is held, then adds one day, a five- or seven-day run, or a month-long run,
' depending on the calendar area clicked. Object-typed tokens from the non-generic interface are
' cast and routed to the typed overloads.
Imports System.Windows
Imports System.Windows.Media.Animation
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common

Public Class DefaultMouseSelector
    Implements IDateSelectionHandler(Of EndlessCalendar.CalendarMouseInteraction)

    ''' <summary>
    ''' The owner sets this before any click, and Selected clears and fills this same instance.
    ''' </summary>
    Public Property Selections As DateRanges

    Public Overridable Sub Visible(lowestDate As Date, highestDate As Date) Implements IDateSelectionHandler(Of EndlessCalendar.CalendarMouseInteraction).Visible

    End Sub

    Public Function Selected(selectedDate As Date, token As EndlessCalendar.CalendarMouseInteraction) As Boolean Implements IDateSelectionHandler(Of EndlessCalendar.CalendarMouseInteraction).Selected
        ' Alt makes the click additive, so earlier selections stay and the new days are appended.
        If Not token.MouseState.Modifier.HasFlag((pelnevio.todoService.Common.KeyboardModifiers.AltKey)) Then
            Selections.Clear()
        End If

        Select Case token.Area
            Case EndlessCalendar.CalendarSelectionAreas.SingleDay
                Selections.AddDate(selectedDate)
            Case EndlessCalendar.CalendarSelectionAreas.Week
                ' Ctrl widens a week click to the start plus six days, and otherwise it is the
                ' start plus four, so a Monday start yields Monday to Sunday or Monday to Friday.
                If token.MouseState.Modifier.HasFlag((pelnevio.todoService.Common.KeyboardModifiers.CtrlKey)) Then
                    Selections.AddRange(selectedDate, selectedDate.AddDays(6))
                Else
                    Selections.AddRange(selectedDate, selectedDate.AddDays(4))
                End If

            Case EndlessCalendar.CalendarSelectionAreas.Month
                ' The run ends one day before the same day next month, for example the 10th
                ' through the 9th of the following month.
                Selections.AddRange(selectedDate, selectedDate.AddMonths(1).AddDays(-1))

        End Select
        Return True


    End Function


    Public Function Selected(dateRange As DateRange, token As EndlessCalendar.CalendarMouseInteraction) As Boolean Implements IDateSelectionHandler(Of EndlessCalendar.CalendarMouseInteraction).Selected
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' DirectCast is used here, so a token that is not a CalendarMouseInteraction raises
    ''' InvalidCastException.
    ''' </summary>
    Public Function Selected(selectedDate As Date, token As Object) As Boolean Implements IDateSelectionHandler.Selected
        Return Selected(selectedDate, DirectCast(token, EndlessCalendar.CalendarMouseInteraction))
    End Function

    Public Function Selected(dateRange As DateRange, token As Object) As Boolean Implements IDateSelectionHandler.Selected
        Return Selected(dateRange, DirectCast(token, EndlessCalendar.CalendarMouseInteraction))
    End Function
End Class

Partial Public Class DayScroller
    Inherits WeekControlBase

End Class
