' Works out which outer edges of a month's calendar block a date's cell lies on, with weeks
' running Monday to Sunday, and tests whether a date falls within a range. Each of the module's
' four edge tests judges one side from the weekday and from IntWeekDay offsets of the month's
' first or last day. CalendarBordering nests these tests into one Borderings value. The converter
' renders the same arithmetic as a line of text for inspection.
Imports System.Globalization
Imports pelnevio.Common.Utilities
Imports System.Windows.Data
Imports pelnevio.Common.Logging
Imports System.ComponentModel
Imports NLog

#Region "Converter "


<ValueConversion(GetType(Date), GetType(String))>
Public Class EndDateDateInfoConverter
    Implements IValueConverter


    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim res As String = ""
        ' Any exception, such as a value that cannot be converted to Date, is swallowed and yields
        ' an empty string.
        Try
            Dim d As Date = CType(value, Date)
            ' Days left after d in the month, minus the IntWeekDay offset of the month's last day;
            ' IsBottomDate compares this same quantity with zero.
            Dim rest As Integer = DateTime.DaysInMonth(d.Year, d.Month) - d.Day - New DateTime(d.Year, d.Month, DateTime.DaysInMonth(d.Year, d.Month)).IntWeekDay(DayOfWeek.Monday)
            res = $"Datum: {d.ToShortDateString()} Wochentag: {d.IntWeekDay(DayOfWeek.Monday)} Summe:{d.Day + (New DateTime(d.Year, d.Month, 1).IntWeekDay(DayOfWeek.Monday))} Summe2:{rest}"
        Catch ex As Exception
        End Try
        Return res
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Converting back throws, so only one-way bindings can use this converter.
        Throw New NotImplementedException
    End Function
End Class

#End Region

#Region "ToolModule "

Module DateExtensions
    Private ReadOnly log As New LogService(LogManager.GetCurrentClassLogger)

    Public Function IsLeftDate(d As Date) As Boolean
        ' The first of the month counts as a left edge even midweek, since it opens the month's
        ' block.
        Return d.DayOfWeek = DayOfWeek.Monday OrElse d.Day = 1
    End Function

    Public Function IsRightDate(d As Date) As Boolean

        Return d.DayOfWeek = DayOfWeek.Sunday
    End Function

    Public Function IsBottomDate(d As Date) As Boolean
        Dim DaysInMonth As Integer = DateTime.DaysInMonth(d.Year, d.Month)
        Dim lastDateInMonth As New DateTime(d.Year, d.Month, DaysInMonth)
        Dim rest As Integer = DaysInMonth - d.Day

        ' A month ending on a Sunday never yields a bottom date here.
        Return lastDateInMonth.DayOfWeek <> DayOfWeek.Sunday AndAlso
               (rest - lastDateInMonth.IntWeekDay(DayOfWeek.Monday)) <= 0
    End Function

    Public Function IsTopDate(d As Date) As Boolean
        Dim FirstDateInMonth As New Date(d.Year, d.Month, 1)

        ' A date is in the first row when its day number plus the first day's IntWeekDay offset
        ' does not exceed 7.
        Return d.Day + FirstDateInMonth.IntWeekDay(DayOfWeek.Monday) <= 7
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function CalendarBordering(d As Date) As Enumerations.Borderings
        Dim result As Enumerations.Borderings = Enumerations.Borderings.NoBordering

        ' Bottom is tested before top, so a date meeting both gets a bottom value. Middle-column
        ' dates that are neither top nor bottom keep NoBordering, and any exception is logged and
        ' also leaves NoBordering.
        Try
            If IsLeftDate(d) Then
                If IsBottomDate(d) Then
                    'Unterer ZellRand
                    result = Enumerations.Borderings.BottomLeft
                ElseIf IsTopDate(d) Then

                    If IsRightDate(d) Then
                        'erste Zeile und erste Spalte
                        result = Enumerations.Borderings.TopLeftRight
                    Else
                        'erste Zeile 
                        result = Enumerations.Borderings.TopLeft
                    End If
                Else
                    'nur erste Spalte
                    result = Enumerations.Borderings.LeftOnly
                End If
            ElseIf IsRightDate(d) Then

                If IsBottomDate(d) Then
                    result = Enumerations.Borderings.BottomRight
                ElseIf IsTopDate(d) Then
                    result = Enumerations.Borderings.TopRight
                Else
                    result = Enumerations.Borderings.RightOnly
                End If
            Else
                If IsBottomDate(d) Then
                    result = Enumerations.Borderings.BottomOnly
                ElseIf IsTopDate(d) Then
                    result = Enumerations.Borderings.TopOnly
                End If
            End If
        Catch ex As Exception
            log.Debug("Fehler in DateBorderConverter")
        End Try

        Return result
    End Function

    ''' <summary>
    ''' 1 when d lies within begin..end (whole days, both ends included), else 0; callers test
    ''' the result for &gt; 0.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function FitsRange(d As Date, begin As Date, [end] As Date) As Integer
        ' If begin is later than end, every date returns 0.
        If d.Date >= begin.Date AndAlso d.Date <= [end].Date Then Return 1
        Return 0
    End Function
End Module

#End Region
