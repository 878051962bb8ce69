' Draws a day-resolution timeline header. Each render walks the range from Minimum to Maximum in
' steps of UseFrequency and makes four passes in order: highlight and weekend fills, text labels,
' the mouse-driven secondary highlight, and finally vertical lines. LineOrigin fixes the vertical
' bands: 0 for month labels, 20 for week labels, 38 for weekday names, 50 for day numbers and 66
' for the cell area. Mouse movement picks a month, a week or a single day by the cursor's band and
' stores those dates in SecondaryHighlightedDatesProperty; leaving the control clears them.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Media
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.Helpers
Imports pelnevio.todoService.Common.Utilities
Imports System.Windows.Controls


Public Class WeekTickBar
    Inherits TickBarBase

#Region "Properties"
    ''' <summary>
    ''' Changes trigger EssentialPropertyChanged. The value decides which days get week lines and
    ''' week labels, but the week number and the hovered week are still computed with Monday as the
    ''' first day.
    ''' </summary>
    Public Shared ReadOnly FirstDayOfWeekProperty As DependencyProperty = DependencyProperty.Register("FirstDayOfWeek", GetType(DayOfWeek), GetType(WeekTickBar), _
                                                                                                    New PropertyMetadata(DayOfWeek.Monday, New PropertyChangedCallback(AddressOf EssentialPropertyChanged)))


#End Region

#Region "Variables"
    ''' <summary>
    ''' Reset at the start of every DrawLines step and set by each Draw*LineAt, so at most one
    ''' vertical line is drawn per step.
    ''' </summary>
    Private bLineDrawn As Boolean = False
    ''' <summary>
    ''' Top edge of the secondary highlight rectangle. It starts at 66 and becomes 38 after the
    ''' first mouse leave.
    ''' </summary>
    Private SecondaryHighlightOrigin As Double = LineOrigin(5)
#End Region

#Region "Contructors"

    Shared Sub New()
        ' set control default style
        DefaultStyleKeyProperty.OverrideMetadata(GetType(WeekTickBar), New FrameworkPropertyMetadata(GetType(WeekTickBar)))
    End Sub

#End Region

#Region "Properties"
    Public Property FirstDayOfWeek() As DayOfWeek
        Get
            Return CType(Me.GetValue(FirstDayOfWeekProperty), DayOfWeek)
        End Get
        Set(ByVal value As DayOfWeek)
            Me.SetValue(FirstDayOfWeekProperty, value)
        End Set
    End Property
#End Region

#Region "Functions"

    Public Overrides ReadOnly Property Resolution As DateToDoubleResolutions
        Get
            Return DateToDoubleResolutions.Day
        End Get
    End Property

#Region "Draw Helper Functions"

    ''' <summary>
    ''' Minor lines cover only the cell area, from 66 down to the bottom.
    ''' </summary>
    Private Sub DrawMinorLineAt(xCoordinate As Double, ByVal dc As DrawingContext, ByVal sizeInfo As Size)
        If Not bLineDrawn Then
            dc.DrawLine(MinorPen(), New Point(xCoordinate, LineOrigin(5)), New Point(xCoordinate, sizeInfo.Height))
            bLineDrawn = True
        End If
    End Sub

    ''' <summary>
    ''' LineOrigin(1) falls to Case Else and gives 0, so year and month lines run the full height.
    ''' </summary>
    Private Sub DrawYearLineAt(xCoordinate As Double, ByVal dc As DrawingContext, ByVal sizeInfo As Size)
        If Not bLineDrawn Then
            dc.DrawLine(MajorPen(), New Point(xCoordinate, LineOrigin(1)), New Point(xCoordinate, sizeInfo.Height))
            bLineDrawn = True
        End If
    End Sub

    Private Sub DrawMonthLineAt(xCoordinate As Double, ByVal dc As DrawingContext, ByVal sizeInfo As Size)
        If Not bLineDrawn Then
            dc.DrawLine(MajorPen(), New Point(xCoordinate, LineOrigin(1)), New Point(xCoordinate, sizeInfo.Height))
            bLineDrawn = True
        End If
    End Sub

    Private Sub DrawWeekLineAt(xCoordinate As Double, ByVal dc As DrawingContext, ByVal sizeInfo As Size)
        If Not bLineDrawn Then
            dc.DrawLine(MajorPen(), New Point(xCoordinate, LineOrigin(2)), New Point(xCoordinate, sizeInfo.Height))
            bLineDrawn = True
        End If
    End Sub

    ''' <summary>
    ''' Index 1, and any index not listed, returns 0.
    ''' </summary>
    Private Function LineOrigin(i As Integer) As Double
        Select Case i
            Case 2
                Return 20
            Case 3
                Return 38
            Case 4
                Return 50
            Case 5
                Return 66
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Pixel width of one step. For example, with UseFrequency 24 and ValueToLocationHor 2, each
    ''' segment is 12 pixels wide.
    ''' </summary>
    Private Function SegmentWidth() As Double
        Return UseFrequency() / ValueToLocationHor()
    End Function

    ''' <summary>
    ''' A negative Frequency falls back to a step of 24.
    ''' </summary>
    Private Function UseFrequency() As Double
        If Frequency < 0 Then
            Return 24
        Else
            Return Frequency
        End If
    End Function

#End Region

    Protected Overrides Sub OnMouseLeave(e As Input.MouseEventArgs)
        MyBase.OnMouseLeave(e)
        SecondaryHighlightOrigin = LineOrigin(3)
        Me.SetValue(SecondaryHighlightedDatesProperty, Nothing)
    End Sub

    Protected Overrides Sub OnMouseMove(e As Input.MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' Inverts the value-to-pixel mapping used in MakeRenderPass: value = x *
        ' ValueToLocationHor + Minimum, truncated to the day.
        Dim highlightDate = DoubleToDate(e.GetPosition(Me).X * ValueToLocationHor + Minimum, Resolution).Date

        Dim l As New List(Of Date)
        ' The cursor's band selects the range. For example, Y=10 highlights the whole month, Y=30
        ' highlights the Monday-based week, and Y=45 highlights only that day.
        If e.GetPosition(Me).Y < LineOrigin(2) Then

            l.AddRange(DateRanges.MonthFromDate(highlightDate).GetDates)

        ElseIf e.GetPosition(Me).Y < LineOrigin(3) Then
            l.AddRange(DateRanges.WeekFromDate(highlightDate, DayOfWeek.Monday).GetDates)
        Else
            l.Add(highlightDate)
        End If
        Me.SetValue(SecondaryHighlightedDatesProperty, l)

    End Sub


    ''' <summary>
    ''' Runs one render action per step. Steps start at Minimum truncated to midnight, so they fall
    ''' on day boundaries. Steps left of the control have negative locations and are skipped, but i
    ''' still counts them. As a result, the action sees count 0 only when the first day boundary
    ''' sits exactly at Minimum. An action that returns False ends the pass.
    ''' </summary>
    Private Sub MakeRenderPass(ByVal dc As DrawingContext, ByVal renderAction As RenderActionDelegate)
        Dim i As Integer = 0
        For actualValue As Double = DateToDouble(DoubleToDate(Minimum).Date) To Maximum Step UseFrequency()
            Dim actualLocation = (actualValue - Minimum()) / ValueToLocationHor
            If actualLocation >= 0 Then
                Dim correspondingDate As Date = DoubleToDate(actualValue, Resolution)
                If Not renderAction.Invoke(dc, actualLocation, correspondingDate, i) Then Exit For
            End If
            i += 1
        Next
    End Sub
    ''' <summary>
    ''' Zero-size renders draw nothing. Lines are drawn in the last pass so they sit above all
    ''' fills, and the secondary highlight sits above the text.
    ''' </summary>
    Protected Overrides Sub OnRender(ByVal drawingContext As DrawingContext)
        If Not RenderSize.Height = 0 Then
            If Not RenderSize.Width = 0 Then
                MyBase.OnRender(drawingContext)


                MakeRenderPass(drawingContext, AddressOf DrawBasicLayout)
                MakeRenderPass(drawingContext, AddressOf DrawTextInfo)
                MakeRenderPass(drawingContext, AddressOf DrawSecondaryHighlighting)
                MakeRenderPass(drawingContext, AddressOf DrawLines)

            End If
        End If

    End Sub

    ''' <summary>
    ''' The call order sets priority. For example, a month's first day that is also FirstDayOfWeek
    ''' gets a week line starting at 20, not a month line from the top, because the week line sets
    ''' bLineDrawn first. Minor lines appear only when ValueToLocationHor is below 6.
    ''' </summary>
    Private Function DrawLines(dc As DrawingContext, actualLocation As Double, correspondingDate As Date, count As Integer) As Boolean
        bLineDrawn = False
        If count = 0 Then DrawYearLineAt(actualLocation, dc, RenderSize)
        If correspondingDate.DayOfWeek = FirstDayOfWeek Then DrawWeekLineAt(actualLocation, dc, RenderSize)

        If correspondingDate.Day = 1 Then
            If correspondingDate.Month = 1 Then
                DrawYearLineAt(actualLocation, dc, RenderSize)
            Else
                'not yearline
                DrawMonthLineAt(actualLocation, dc, RenderSize)
            End If
        ElseIf ValueToLocationHor() < 6 Then
            DrawMinorLineAt(actualLocation, dc, RenderSize)
        End If
        Return True
    End Function

    ''' <summary>
    ''' The rectangle spans the segment ending at actualLocation, which belongs to the previous day,
    ''' so the lookup uses AddDays(-1). A step at location 0 has no segment to its left and is
    ''' skipped.
    ''' </summary>
    Private Function DrawSecondaryHighlighting(dc As DrawingContext, actualLocation As Double, correspondingDate As Date, count As Integer) As Boolean
        If actualLocation > 0 Then
            If GetSecondaryHighlightedDates(Me) IsNot Nothing Then
                If GetSecondaryHighlightedDates(Me).Contains(correspondingDate.AddDays(-1)) Then
                    dc.DrawRectangle(GetSecondaryHighlightBrush(Me), Nothing, New System.Windows.Rect(New Point(actualLocation - SegmentWidth(), SecondaryHighlightOrigin), New Point(actualLocation, RenderSize.Height)))
                End If
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Month labels are bold, 1.2 times FontSize, in the top band, 4 pixels right of the boundary.
    ''' </summary>
    Private Sub MonthInfoOut(xCoordinate As Double, text As String, ByVal dc As DrawingContext)
        Dim formMonth As New FormattedText(text, CultureInfo.GetCultureInfo("de-de"), FlowDirection.LeftToRight, FontFamily.GetTypefaces()(0), FontSize * 1.2, Foreground, 1.0)
        formMonth.SetFontWeight(FontWeights.Bold)
        dc.DrawText(formMonth, New Point(xCoordinate + 4, LineOrigin(1)))
    End Sub
    ''' <summary>
    ''' A first step (count 0) before day 25 gets a month-and-year label. Later month starts show
    ''' the year only in January.
    ''' </summary>
    Private Function DrawTextInfo(dc As DrawingContext, actualLocation As Double, correspondingDate As Date, count As Integer) As Boolean
        If count = 0 Then
            If correspondingDate.Day < 25 Then
                MonthInfoOut(actualLocation, GetMonthName(correspondingDate.Month, False) & " " & correspondingDate.Year.ToString, dc)
            End If
        End If

        If correspondingDate.Day = 1 Then
            If count = 0 OrElse correspondingDate.Month = 1 Then
                MonthInfoOut(actualLocation, GetMonthName(correspondingDate.Month, False) & " " & correspondingDate.Year.ToString, dc)
            Else
                MonthInfoOut(actualLocation, GetMonthName(correspondingDate.Month, False), dc)
            End If
        End If

        If correspondingDate.DayOfWeek = FirstDayOfWeek Then
            ' The week number always uses the first-four-day rule with Monday, whatever
            ' FirstDayOfWeek is.
            Dim week As Integer = DateTimeFormatInfo.CurrentInfo.Calendar.GetWeekOfYear(CDate(correspondingDate), CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday)
            Dim formWeek As New FormattedText("KW " & week.ToString, _
                                              CultureInfo.GetCultureInfo("de-de"), _
                                              FlowDirection.LeftToRight, _
                                              FontFamily.GetTypefaces()(0), _
                                              FontSize, _
                                              Foreground, 1.0)
            dc.DrawText(formWeek, New Point(actualLocation + 2, LineOrigin(2)))
        End If

        Dim formWeekday As New FormattedText(DateTimeFormatInfo.CurrentInfo.GetAbbreviatedDayName(correspondingDate.DayOfWeek), _
                                           CultureInfo.GetCultureInfo("de-de"), _
                                           FlowDirection.LeftToRight, _
                                           FontFamily.GetTypefaces()(0), _
                                           FontSize * 0.8, _
                                           Foreground, 1.0)

        Dim formDay As New FormattedText(correspondingDate.Day.ToString, _
                                           CultureInfo.GetCultureInfo("de-de"), _
                                           FlowDirection.LeftToRight, _
                                           FontFamily.GetTypefaces()(0), _
                                           FontSize, _
                                           Foreground, 1.0)
        formDay.SetFontWeight(FontWeights.Bold)


        ' When ValueToLocationHor is below 1.5, every day is labelled and centred in its segment.
        ' For example, a 20-pixel segment and 12-pixel text give an offset of 4. Otherwise, only
        ' FirstDayOfWeek days get labels, 2 pixels right of the line.
        If ValueToLocationHor() < 1.5 Then
            Dim diff = (SegmentWidth() - formWeekday.Width) / 2
            dc.DrawText(formWeekday, New Point(actualLocation + diff, LineOrigin(3)))
            diff = (SegmentWidth() - formDay.Width) / 2
            dc.DrawText(formDay, New Point(actualLocation + diff, LineOrigin(4)))
        ElseIf correspondingDate.DayOfWeek = FirstDayOfWeek Then
            dc.DrawText(formWeekday, New Point(actualLocation + 2, LineOrigin(3)))
            dc.DrawText(formDay, New Point(actualLocation + 2, LineOrigin(4)))
        End If


        Return True
    End Function

    ''' <summary>
    ''' The highlight fill uses the same previous-day segment convention as
    ''' DrawSecondaryHighlighting. On a Sunday boundary, when ValueToLocationHor is below 16, the
    ''' weekend rectangle runs from the segment before it (Saturday) to the segment after it
    ''' (Sunday), with a 0.5-pixel inset on the left.
    ''' </summary>
    Private Function DrawBasicLayout(dc As DrawingContext, actualLocation As Double, correspondingDate As Date, count As Integer) As Boolean

        ' Do not draw first line
        If actualLocation > 0 Then
            If Not GetHighlightedDates(Me) Is Nothing Then
                If GetHighlightedDates(Me).Contains(correspondingDate.AddDays(-1)) Then
                    dc.DrawRectangle(GetHighlightBrush(Me), Nothing, New System.Windows.Rect(New Point(actualLocation - SegmentWidth(), LineOrigin(5)), New Point(actualLocation, RenderSize.Height)))

                End If
            End If

            If ValueToLocationHor < 16 AndAlso correspondingDate.DayOfWeek = DayOfWeek.Sunday Then
                dc.DrawRectangle(GetWeekEndBrush(Me), Nothing, New System.Windows.Rect(New Point(actualLocation - SegmentWidth() + 0.5, LineOrigin(5)), New Point(actualLocation + SegmentWidth(), RenderSize.Height)))
            End If
        End If
        Return True
    End Function
#End Region

End Class
