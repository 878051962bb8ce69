' Provides the shared plumbing for controls that draw ticks across a date range. BeginDate and
' EndDate are turned into numbers by Utilities.DateToDouble, using the Resolution each subclass
' supplies, to give Minimum and Maximum. ValueToLocationHor and ValueToLocationVert divide that
' span by the rendered size. The two dates and every attached brush or date-list property share
' EssentialPropertyChanged, which calls InvalidateVisual so WPF runs OnRender again; a size change
' does the same, but Frequency does not. Pens are built fresh from brushes attached to the control
' itself, and IsWeekEnd maps a day count from BeginDate to Saturday or Sunday.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports pelnevio.todoService.Common

''' <summary>
''' A subclass must supply Resolution. The base OnRender draws no ticks, only a transparent
''' rectangle over the whole control.
''' </summary>
Public MustInherit Class TickBarBase
    Inherits Control
    ''' <summary>
    ''' Gets the date to double resolution used by this TickBarBase.
    ''' </summary>
    Public MustOverride ReadOnly Property Resolution As pelnevio.todoService.Common.Utilities.DateToDoubleResolutions


    ''' <summary>
    ''' Identifies the <see cref="EndDate"/> dependency property.
    ''' </summary>
    Public Shared ReadOnly EndDateProperty As DependencyProperty = DependencyProperty.Register("EndDate", GetType(Date), GetType(TickBarBase), New PropertyMetadata(New PropertyChangedCallback(AddressOf TickBarBase.EssentialPropertyChanged)))
    ''' <summary>
    '''  Gets or Sets the EndDate for this TickBarBase.
    ''' </summary>
    ''' <remarks>
    '''  EndDate is converted to something simillar to Milliseconds.
    ''' </remarks>
    Public Property EndDate As Date
        Get
            ' The registration gives no default, so an unset EndDate holds Date's default value.
            ' Changing it runs EssentialPropertyChanged, so the next render uses the new end.
            Return CDate(GetValue(EndDateProperty))
        End Get

        Set(ByVal value As Date)
            SetValue(EndDateProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Identifies the <see cref="BeginDate"/> dependency property.
    ''' </summary>
    Public Shared ReadOnly BeginDateProperty As DependencyProperty = DependencyProperty.Register("BeginDate", GetType(Date), GetType(TickBarBase), New PropertyMetadata(New PropertyChangedCallback(AddressOf TickBarBase.EssentialPropertyChanged)))
    ''' <summary>
    '''  Gets or Sets the BeginDate for this TickBarBase.
    ''' </summary>
    ''' <remarks>
    '''  BeginDate is converted to something simillar to Milliseconds.
    ''' </remarks>
    Public Property BeginDate As Date
        Get
            ' BeginDate sets both Minimum and the weekday that IsWeekEnd counts from. Changing it
            ' therefore moves the scale and also changes which counts are weekends.
            Return CDate(GetValue(BeginDateProperty))
        End Get

        Set(ByVal value As Date)
            SetValue(BeginDateProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' This is the shared change callback for the dates and all attached brush and date-list
    ''' properties. It casts the owner to Control and marks it for a new render. Attached properties
    ''' can be set on any DependencyObject, so setting one on an object that is not a Control makes
    ''' this cast throw InvalidCastException.
    ''' </summary>
    Protected Shared Sub EssentialPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, Control).InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Identifies the <see cref="WeekEndBrush"/> attached dependency
    ''' property.
    ''' </summary>
    Public Shared ReadOnly WeekEndBrushProperty As DependencyProperty = DependencyProperty.RegisterAttached("WeekEndBrush", GetType(SolidColorBrush), GetType(TickBarBase), New PropertyMetadata(New SolidColorBrush(Colors.BlanchedAlmond) With {.Opacity = 0.3}, New PropertyChangedCallback(AddressOf TickBarBase.EssentialPropertyChanged)))
    ''' <summary>
    ''' Gets the WeekEndBrush attached dependency property of this TickBarBase.
    ''' </summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1062:ValidateArgumentsOfPublicMethods")>
    Public Shared Function GetWeekEndBrush(ByVal element As DependencyObject) As SolidColorBrush
        ' Every Get/Set helper here rejects a Nothing element with ArgumentNullException before
        ' touching the property store. The value itself may be Nothing.
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If

        ' Without an explicit value, this returns the single default brush held in the metadata,
        ' BlanchedAlmond at 0.3 opacity, which every element shares.
        Return CType(element.GetValue(WeekEndBrushProperty), SolidColorBrush)
    End Function
    ''' <summary>
    ''' Sets the WeekEndBrush attached dependency property of this TickBarBase.
    ''' </summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1062:ValidateArgumentsOfPublicMethods")>
    Public Shared Sub SetWeekEndBrush(ByVal element As DependencyObject, ByVal value As SolidColorBrush)
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If

        element.SetValue(WeekEndBrushProperty, value)
    End Sub
    ''' <summary>
    ''' Identifies the <see cref="HighlightBrush"/> attached dependency
    ''' property.
    ''' </summary>
    Public Shared ReadOnly HighlightBrushProperty As DependencyProperty = DependencyProperty.RegisterAttached("HighlightBrush", GetType(SolidColorBrush), GetType(TickBarBase), New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf TickBarBase.EssentialPropertyChanged)))
    ''' <summary>
    ''' Gets the HighlightBrush attached dependency property of this TickBarBase.
    ''' </summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1062:ValidateArgumentsOfPublicMethods")>
    Public Shared Function GetHighlightBrush(ByVal element As DependencyObject) As SolidColorBrush
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If

        ' HighlightBrush and SecondaryHighlightBrush default to Nothing; only WeekEndBrush has a
        ' fallback brush.
        Return CType(element.GetValue(HighlightBrushProperty), SolidColorBrush)
    End Function
    ''' <summary>
    ''' Sets the HighlightBrush attached dependency property of this TickBarBase.
    ''' </summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1062:ValidateArgumentsOfPublicMethods")>
    Public Shared Sub SetHighlightBrush(ByVal element As DependencyObject, ByVal value As SolidColorBrush)
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If

        element.SetValue(HighlightBrushProperty, value)
    End Sub
    ''' <summary>
    ''' Identifies the <see cref="SecondaryHighlightBrush"/> attached dependency
    ''' property.
    ''' </summary>
    Public Shared ReadOnly SecondaryHighlightBrushProperty As DependencyProperty = DependencyProperty.RegisterAttached("SecondaryHighlightBrush", GetType(SolidColorBrush), GetType(TickBarBase), New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf TickBarBase.EssentialPropertyChanged)))
    ''' <summary>
    ''' Gets the SecondaryHighlightBrush attached dependency property of this
    ''' TickBarBase.
    ''' </summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1062:ValidateArgumentsOfPublicMethods")>
    Public Shared Function GetSecondaryHighlightBrush(ByVal element As DependencyObject) As SolidColorBrush
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If

        Return CType(element.GetValue(SecondaryHighlightBrushProperty), SolidColorBrush)
    End Function
    ''' <summary>
    ''' Sets the SecondaryHighlightBrush attached dependency property of this
    ''' TickBarBase.
    ''' </summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1062:ValidateArgumentsOfPublicMethods")>
    Public Shared Sub SetSecondaryHighlightBrush(ByVal element As DependencyObject, ByVal value As SolidColorBrush)
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If

        element.SetValue(SecondaryHighlightBrushProperty, value)
    End Sub
    ''' <summary>
    ''' The change callback runs only when a different collection object is assigned. Adding or
    ''' removing dates in the same collection does not invalidate the rendering, and the same holds
    ''' for SecondaryHighlightedDates.
    ''' </summary>
    Public Shared ReadOnly HighlightedDatesProperty As DependencyProperty = DependencyProperty.RegisterAttached("HighlightedDates", GetType(IEnumerable(Of Date)), GetType(TickBarBase), New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf TickBarBase.EssentialPropertyChanged)))

    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1062:ValidateArgumentsOfPublicMethods")>
    Public Shared Function GetHighlightedDates(ByVal element As DependencyObject) As IEnumerable(Of Date)
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If

        Return CType(element.GetValue(HighlightedDatesProperty), IEnumerable(Of Date))
    End Function
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1062:ValidateArgumentsOfPublicMethods")>
    Public Shared Sub SetHighlightedDates(ByVal element As DependencyObject, ByVal value As IEnumerable(Of Date))
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If

        element.SetValue(HighlightedDatesProperty, value)
    End Sub
    Public Shared ReadOnly SecondaryHighlightedDatesProperty As DependencyProperty = DependencyProperty.RegisterAttached("SecondaryHighlightedDates", GetType(IEnumerable(Of Date)), GetType(TickBarBase), New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf TickBarBase.EssentialPropertyChanged)))

    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1062:ValidateArgumentsOfPublicMethods")>
    Public Shared Function GetSecondaryHighlightedDates(ByVal element As DependencyObject) As IEnumerable(Of Date)
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If

        Return CType(element.GetValue(SecondaryHighlightedDatesProperty), IEnumerable(Of Date))
    End Function
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1062:ValidateArgumentsOfPublicMethods")>
    Public Shared Sub SetSecondaryHighlightedDates(ByVal element As DependencyObject, ByVal value As IEnumerable(Of Date))
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If

        element.SetValue(SecondaryHighlightedDatesProperty, value)
    End Sub
    ''' <summary>
    ''' Identifies the <see cref="Frequency"/> dependency property.
    ''' </summary>
    Public Shared ReadOnly FrequencyProperty As DependencyProperty = DependencyProperty.Register("Frequency", GetType(Double), GetType(TickBarBase), New PropertyMetadata(CType(-1.0#, Object)))
    ''' <summary>
    '''  Gets or Sets the Frequency for this TickBarBase.
    ''' </summary>
    ''' <remarks>
    '''  Frequency is converted to something simillar to Milliseconds.
    ''' </remarks>
    Public Property Frequency As Double
        Get
            ' Frequency defaults to -1.0 and has no change callback, so assigning it does not
            ' invalidate the visual. A new value appears only on a render triggered by something
            ' else.
            Return CDbl(GetValue(FrequencyProperty))
        End Get

        Set(ByVal value As Double)
            SetValue(FrequencyProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Identifies the <see cref="MinorPenBrush"/> attached dependency property.
    ''' </summary>
    Public Shared ReadOnly MinorPenBrushProperty As DependencyProperty = DependencyProperty.RegisterAttached("MinorPenBrush", GetType(Brush), GetType(TickBarBase), New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf TickBarBase.EssentialPropertyChanged)))
    ''' <summary>
    ''' Gets the MinorPenBrush attached dependency property of this TickBarBase.
    ''' </summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1062:ValidateArgumentsOfPublicMethods")>
    Public Shared Function GetMinorPenBrush(ByVal element As DependencyObject) As Brush
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If

        Return CType(element.GetValue(MinorPenBrushProperty), Brush)
    End Function
    ''' <summary>
    ''' Sets the MinorPenBrush attached dependency property of this TickBarBase.
    ''' </summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1062:ValidateArgumentsOfPublicMethods")>
    Public Shared Sub SetMinorPenBrush(ByVal element As DependencyObject, ByVal value As Brush)
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If

        element.SetValue(MinorPenBrushProperty, value)
    End Sub
    ''' <summary>
    ''' Identifies the <see cref="MajorPenBrush"/> attached dependency property.
    ''' </summary>
    Public Shared ReadOnly MajorPenBrushProperty As DependencyProperty = DependencyProperty.RegisterAttached("MajorPenBrush", GetType(Brush), GetType(TickBarBase), New PropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf TickBarBase.EssentialPropertyChanged)))
    ''' <summary>
    ''' Gets the MajorPenBrush attached dependency property of this TickBarBase.
    ''' </summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1062:ValidateArgumentsOfPublicMethods")>
    Public Shared Function GetMajorPenBrush(ByVal element As DependencyObject) As Brush
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If

        Return CType(element.GetValue(MajorPenBrushProperty), Brush)
    End Function
    ''' <summary>
    ''' Sets the MajorPenBrush attached dependency property of this TickBarBase.
    ''' </summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1062:ValidateArgumentsOfPublicMethods")>
    Public Shared Sub SetMajorPenBrush(ByVal element As DependencyObject, ByVal value As Brush)
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If

        element.SetValue(MajorPenBrushProperty, value)
    End Sub
    ''' <summary>
    ''' Each call creates a new one-pixel Pen from the brush attached to this control, so a brush
    ''' change shows on the next render with no cached pen to refresh. If no brush was set, the
    ''' pen's brush is Nothing.
    ''' </summary>
    Protected Function MinorPen() As Pen
        Return New Pen(GetMinorPenBrush(Me), 1.0)
    End Function
    Protected Function MajorPen() As Pen
        Return New Pen(GetMajorPenBrush(Me), 1.0)
    End Function
    ''' <summary>
    ''' This callback shape takes the drawing context, a location along the bar, the date at that
    ''' location and a running count, and returns a Boolean.
    ''' </summary>
    Protected Delegate Function RenderActionDelegate(dc As System.Windows.Media.DrawingContext, actualLocation As Double, correspondingDate As Date, count As Integer) As Boolean
    ''' <summary>
    ''' ValueToLocationHor and ValueToLocationVert read the render size, so a resize must trigger a
    ''' new render even though no dependency property changed.
    ''' </summary>
    Protected Overrides Sub OnRenderSizeChanged(sizeInfo As SizeChangedInfo)
        MyBase.OnRenderSizeChanged(sizeInfo)
        InvalidateVisual()
    End Sub
    ''' <summary>
    ''' Recomputed on every call from the current BeginDate and the subclass's Resolution; nothing
    ''' is cached.
    ''' </summary>
    Protected Function Minimum() As Double
        Return pelnevio.todoService.Common.Utilities.DateToDouble(BeginDate, Resolution)
    End Function
    ''' <summary>
    ''' If EndDate comes before BeginDate, Maximum is below Minimum and both location ratios become
    ''' negative.
    ''' </summary>
    Protected Function Maximum() As Double
        Return pelnevio.todoService.Common.Utilities.DateToDouble(EndDate, Resolution)
    End Function


    Protected Overrides Sub OnRender(drawingContext As DrawingContext)
        MyBase.OnRender(drawingContext)

        ' Painting the full ActualWidth by ActualHeight with a Transparent brush makes the whole
        ' control hit-testable, even where no tick is drawn; a null brush would not be.
        drawingContext.DrawRectangle(Brushes.Transparent, New Pen(Brushes.Transparent, 1.0), New Rect(0, 0, ActualWidth, ActualHeight))
    End Sub


    Protected Function IsWeekEnd(count As Integer) As Boolean
        ' Count is taken as days after BeginDate. (count + DayOfWeek) Mod 7 gives that day's
        ' weekday, with Sunday as 0. Adding 1 and taking Mod 7 again maps Saturday (6) to 0 and
        ' Sunday (0) to 1, so only those two pass the <= 1 test. With BeginDate on a Friday (5):
        ' count 1 gives 0, a Saturday; count 2 gives 1, a Sunday; count 3 gives 2, not a weekend.
        Return ((count + CInt(BeginDate.DayOfWeek)) Mod 7 + 1) Mod 7 <= 1
    End Function

    Protected Function ValueToLocationVert() As Double
        ' Gives value units per pixel along the height. A span of 1000 over 500 pixels gives 2, so
        ' a value 300 above Minimum lies 150 pixels from the edge. Double division does not throw:
        ' a zero height gives Infinity, or NaN when the span is also zero.
        Return (Maximum() - Minimum()) / RenderSize.Height
    End Function

    Protected Function ValueToLocationHor() As Double
        ' Gives the same ratio across the width: dividing an offset from Minimum by it gives an x
        ' coordinate. Before layout the width is 0, so expect the same Infinity or NaN.
        Return (Maximum() - Minimum()) / RenderSize.Width
    End Function


End Class
