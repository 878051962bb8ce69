' Draws a vertical time ruler: horizontal lines from Minimum to Maximum, drawn heavier on full
' hours, with hh:00 labels in a left gutter. The gutter width and half a label's height come from
' measuring a sample string in the current font. They are computed on first use and computed
' again, with a redraw, whenever FontSize changes while the control is loaded. Each value maps to
' y by dividing its distance from Minimum by ValueToLocationVert, and the line step gets coarser
' as that ratio rises.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' Represents A Custom TickBar To Display Hours
''' </summary>
Partial Public Class HourTickBar
    Inherits TickBarBase
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(HourTickBar), New FrameworkPropertyMetadata(GetType(HourTickBar)))
    End Sub

    ''' <summary>
    ''' -1 means not yet measured; the getters measure on first read, so both offsets come from the
    ''' same CalculateOffsets call.
    ''' </summary>
    Private _LeftOffset As Double = -1

    Public ReadOnly Property LeftOffset As Double
        Get
            If _LeftOffset < 0 Then CalculateOffsets()
            Return _LeftOffset
        End Get
    End Property

    Private _TopOffset As Double = -1

    Public ReadOnly Property TopOffset As Double
        Get
            If _TopOffset < 0 Then CalculateOffsets()
            Return _TopOffset
        End Get
    End Property

    Public ReadOnly Property LeftContentMargin As Thickness
        Get
            ' Keeps the element's own top, right and bottom margins and sets the left one to the
            ' gutter width, so content placed with it starts to the right of the labels.
            Return New Thickness(LeftOffset, Margin.Top, Margin.Right, Margin.Bottom)
        End Get
    End Property

    Private Listening As Boolean = False

    ''' <summary>
    ''' The left gutter is the width of a sample label plus 2, and TopOffset is half its height. The
    ''' FontSize listener is attached once while the tick bar is loaded, so later size changes
    ''' recompute the offsets and redraw.
    ''' </summary>
    Private Sub CalculateOffsets()

        Dim formattedText = RenderedHourText("33:33")
        _LeftOffset = formattedText.Width + 2
        _TopOffset = formattedText.Height / 2
        If Not Listening Then
            DependencyPropertyDescriptor.FromProperty(Control.FontSizeProperty, GetType(HourTickBar)).AddValueChanged(Me, AddressOf FontSizeChanged)
            AddHandler Unloaded, AddressOf DetachFontSizeListener
            Listening = True
        End If
    End Sub

    Private Sub DetachFontSizeListener(sender As Object, e As RoutedEventArgs)
        ' On unload the FontSize listener is removed, because AddValueChanged holds a reference to
        ' this control until it is removed; one reattachment is then set up for the next Loaded.
        RemoveHandler Unloaded, AddressOf DetachFontSizeListener
        DependencyPropertyDescriptor.FromProperty(Control.FontSizeProperty, GetType(HourTickBar)).RemoveValueChanged(Me, AddressOf FontSizeChanged)
        Listening = False
        AddHandler Loaded, AddressOf ReattachFontSizeListener
    End Sub

    Private Sub ReattachFontSizeListener(sender As Object, e As RoutedEventArgs)
        RemoveHandler Loaded, AddressOf ReattachFontSizeListener
        ' FontSizeChanged measures again, and because Listening is now False, CalculateOffsets
        ' attaches the listener again; a font change made while unloaded is picked up as well.
        FontSizeChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub FontSizeChanged(sender As Object, e As EventArgs)
        CalculateOffsets()
        InvalidateVisual()
    End Sub

    Public Overrides ReadOnly Property Resolution As pelnevio.todoService.Common.Utilities.DateToDoubleResolutions
        Get
            Return pelnevio.todoService.Common.Utilities.DateToDoubleResolutions.Minute
        End Get
    End Property

    Private Sub DrawMinorLineAt(yCoordinate As Double, dc As DrawingContext)
        dc.DrawLine(MinorPen(), New Point(LeftOffset + 1, yCoordinate), New Point(RenderSize.Width, yCoordinate))
    End Sub

    Private Sub DrawHourLineAt(yCoordinate As Double, dc As DrawingContext)
        dc.DrawLine(MajorPen(), New Point(LeftOffset + 1, yCoordinate), New Point(RenderSize.Width, yCoordinate))
    End Sub

    Private Function RenderedHourText(text As String) As FormattedText
        ' Measured with the de-de culture, the first typeface of FontFamily, the current FontSize
        ' and Foreground, at 1 pixel per DIP; offsets and labels use the same measurement.
        Return New FormattedText(text, Globalization.CultureInfo.GetCultureInfo("de-de"), FlowDirection.LeftToRight, FontFamily.GetTypefaces().ElementAtOrDefault(0), FontSize, Foreground, 1)
    End Function

    Private Sub TextOut(yCoordinate As Double, text As String, dc As DrawingContext)
        Dim formattedText = RenderedHourText(text)
        ' Centres the label on its line, 1 px lower: a height of 16 at y 100 gives top 93; x
        ' right-aligns the label 1 px left of the gutter edge.
        Dim top As Double = yCoordinate - formattedText.Height / 2 + 1
        dc.DrawText(formattedText, New Point(LeftOffset - formattedText.Width - 1, top))
    End Sub

    Private Function UseFrequency() As Double
        ' Frequency is raised to at least 15. Since y divides by ValueToLocationVert, that ratio
        ' is value units per pixel, and denser scales force coarser steps: Frequency 10 at ratio 3
        ' becomes 15, then 30; at ratio 5 it becomes 60.
        Dim result As Double = Frequency
        If result < 15 Then
            result = 15
        End If
        If result < 30 AndAlso ValueToLocationVert() > 2 Then
            result = 30
        End If
        If result < 60 AndAlso ValueToLocationVert() > 4 Then
            result = 60
        End If
        Return result
    End Function

    Private Sub DrawLines(dc As DrawingContext)
        Dim value As Double
        Dim count As Integer
        ' Skipped only when both dimensions are zero; the loop includes Maximum itself, and values
        ' at minute 0 get the major pen.
        If RenderSize.Height <> 0 OrElse RenderSize.Width <> 0 Then
            value = Minimum()
            count = 0
            While value <= Maximum()
                Dim y As Double = (value - Minimum()) / ValueToLocationVert()
                If pelnevio.todoService.Common.Utilities.DoubleToDate(value, Resolution).Minute = 0 Then
                    DrawHourLineAt(y, dc)
                Else
                    DrawMinorLineAt(y, dc)
                End If
                count += 1
                value += UseFrequency()
            End While
        End If
    End Sub

    Private Sub DrawHours(dc As DrawingContext)
        Dim value As Double
        If RenderSize.Height <> 0 OrElse RenderSize.Width <> 0 Then
            value = Minimum()
            While value <= Maximum()
                Dim y As Double = (value - Minimum()) / ValueToLocationVert()
                Dim time As DateTime = pelnevio.todoService.Common.Utilities.DoubleToDate(value, Resolution)
                TextOut(y, time.Hour.ToString("D2") & ":00", dc)
                ' Labels step by 60 values from Minimum, one hour at minute resolution, and each
                ' shows the hour of its value as hh:00.
                value += 60
            End While
        End If
    End Sub

    Public Sub RaisePropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    Protected Overrides Sub OnRender(drawingContext As DrawingContext)
        MyBase.OnRender(drawingContext)
        ' Lines are drawn before labels so the labels lie on top.
        DrawLines(drawingContext)
        DrawHours(drawingContext)
    End Sub

End Class
