' Implements a range zoom bar. The thumb's edges are fractions of the control width, and they map
' onto a scope three times as wide as the ValueLow to ValueHigh window. Dragging an edge zooms,
' dragging the body pans, and ReportNewValues turns the edges back into values. When a drag ends
' or the values change from outside, an asynchronous reset recomputes the scope around the window.
' It animates the thumb back to its resting thresholds and LowerBound/HigherBound to the scope
' ends. A generation counter lets a newer reset stop an older one.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports System.Windows.Input
Imports System.Threading.Tasks

''' <summary>
''' Interaction logic for ZoomScroller.xaml
''' </summary>
Public Class ZoomScroller
    Implements INotifyPropertyChanged

#Region "Properties"
    Public Shared ReadOnly ValueLowProperty As DependencyProperty = DependencyProperty.Register("ValueLow", GetType(Double), GetType(ZoomScroller), New PropertyMetadata(5000.0, AddressOf RangeChanged))
    Public Shared ReadOnly ValueHighProperty As DependencyProperty = DependencyProperty.Register("ValueHigh", GetType(Double), GetType(ZoomScroller), New PropertyMetadata(5070.0, AddressOf RangeChanged))
    Public Shared ReadOnly ValueMinProperty As DependencyProperty = DependencyProperty.Register("ValueMin", GetType(Double), GetType(ZoomScroller), New PropertyMetadata(0.0))
    Public Shared ReadOnly ValueMaxProperty As DependencyProperty = DependencyProperty.Register("ValueMax", GetType(Double), GetType(ZoomScroller), New PropertyMetadata(7000.0))
    Public Shared ReadOnly DistanceMaxProperty As DependencyProperty = DependencyProperty.Register("DistanceMax", GetType(Double), GetType(ZoomScroller), New PropertyMetadata(365.0))
    Public Shared ReadOnly DistanceMinProperty As DependencyProperty = DependencyProperty.Register("DistanceMin", GetType(Double), GetType(ZoomScroller), New PropertyMetadata(7.0))
    ''' <summary>
    ''' LowerBound and HigherBound are outputs: the scope ends, animated by a reset and set directly
    ''' by Skip; the Double default is 0.
    ''' </summary>
    Public Shared ReadOnly HigherBoundProperty As DependencyProperty = DependencyProperty.Register("HigherBound", GetType(Double), GetType(ZoomScroller), New PropertyMetadata(Nothing))
    Public Shared ReadOnly LowerBoundProperty As DependencyProperty = DependencyProperty.Register("LowerBound", GetType(Double), GetType(ZoomScroller), New PropertyMetadata(Nothing))

    REM There is a value on which to zoom on. In days, e.g. from 1943330 to 6000000
    Public Property ValueLow As Double
        Get
            Return GetValue(ValueLowProperty)
        End Get
        Set(value As Double)
            SetValue(ValueLowProperty, value)
        End Set
    End Property

    Public Property ValueHigh As Double
        Get
            Return GetValue(ValueHighProperty)
        End Get
        Set(value As Double)
            SetValue(ValueHighProperty, value)
        End Set
    End Property

    REM Re-Set Ranges if someone changes the content
    Private Shared Sub RangeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Restarts the reset only for outside changes. Writes from ReportNewValues set _Reporting,
        ' and nothing happens before the first CalculateScope sets _Ready.
        Try
            Dim wasSelf As ZoomScroller = d
            If Not wasSelf._Reporting AndAlso wasSelf._Ready Then
                wasSelf.StartResetAnimation()
            End If
            wasSelf = Nothing
        Catch ex As Exception

        End Try
    End Sub

    REM There is an upper and lower bound at which the zoom arrives at the other end
    Public Property ValueMin As Double
        Get
            Return GetValue(ValueMinProperty)
        End Get
        Set(value As Double)
            SetValue(ValueMinProperty, value)
        End Set
    End Property
    Public Property ValueMax As Double
        Get
            Return GetValue(ValueMaxProperty)
        End Get
        Set(value As Double)
            SetValue(ValueMaxProperty, value)
        End Set
    End Property

    Public Property DistanceMax As Double
        Get
            Return GetValue(DistanceMaxProperty)
        End Get
        Set(value As Double)
            SetValue(DistanceMaxProperty, value)
        End Set
    End Property
    Public Property DistanceMin As Double
        Get
            Return GetValue(DistanceMinProperty)
        End Get
        Set(value As Double)
            SetValue(DistanceMinProperty, value)
        End Set
    End Property

    REM Actual value beeing calculated
    Public Property HigherBound As Double
        Get
            Return GetValue(HigherBoundProperty)
        End Get
        Set(value As Double)
            SetValue(HigherBoundProperty, value)
        End Set
    End Property
    Public Property LowerBound As Double
        Get
            Return GetValue(LowerBoundProperty)
        End Get
        Set(value As Double)
            SetValue(LowerBoundProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Resting fractions of the thumb edges. About the middle third matches a window centred in a
    ''' scope three times its width; ThumbSize 0.5 would give 0.25 and 0.75.
    ''' </summary>
    Private THRESHOLD_MIN As Double = 0.33
    Private THRESHOLD_MAX As Double = 0.67

    ''' <summary>
    ''' Milliseconds waited before each reset frame.
    ''' </summary>
    Private Const FRAMETIME% = 8
    Private _AnimationSpeed As Double = 1
    Public Property AnimationSpeed() As Double
        Get
            Return _AnimationSpeed
        End Get
        Set(value As Double)
            _AnimationSpeed = value
        End Set
    End Property

    Private _ThumbSize As Double
    Public Property ThumbSize() As Double
        Get
            Return _ThumbSize
        End Get
        Set(value As Double)
            _ThumbSize = value
            THRESHOLD_MIN = (1 - value) / 2
            THRESHOLD_MAX = 1 - THRESHOLD_MIN
            ' The thumb jumps to the new resting edges without animation.
            LeftBound = THRESHOLD_MIN
            RightBound = THRESHOLD_MAX
        End Set
    End Property

    ''' <summary>
    ''' The value range that the full control width stands for.
    ''' </summary>
    Private _ScopeLow As Double
    Private _ScopeHigh As Double
    ''' <summary>
    ''' _Ready turns true at the first CalculateScope, _Reporting marks writes from the thumb,
    ''' _Resetting blocks reporting while a reset runs, and _Repainting makes the next reset a
    ''' single frame.
    ''' </summary>
    Private _Repainting As Boolean = False
    Private _Ready As Boolean = False
    Private _Reporting As Boolean = False
    Private _Resetting As Boolean = False
    Private _ThumbBuffer As Double
    ''' <summary>
    ''' ThumbMargin and ThumbWidth both depend on the width and both edges, so each of those setters
    ''' raises both.
    ''' </summary>
    Private Sub UpdateReactiveProperties()
        RaisePropertyChanged("ThumbMargin")
        RaisePropertyChanged("ThumbWidth")
    End Sub

    Private _ReactiveWidth As Double
    Private _RightBound As Double
    Private _LeftBound As Double
    Private Property LeftBound() As Double
        Get
            Return _LeftBound
        End Get
        Set(value As Double)
            _LeftBound = value
            UpdateReactiveProperties()
        End Set
    End Property
    Private Property RightBound() As Double
        Get
            Return _RightBound
        End Get
        Set(value As Double)
            _RightBound = value
            UpdateReactiveProperties()
        End Set
    End Property
    Private Property ReactiveWidth() As Double
        Get
            Return _ReactiveWidth
        End Get
        Set(value As Double)
            _ReactiveWidth = value
            UpdateReactiveProperties()
        End Set
    End Property

    ''' <summary>
    ''' For example, width 300 with edges 0.33 and 0.67 gives margins of 99 on each side and
    ''' ThumbWidth 102.
    ''' </summary>
    Public ReadOnly Property ThumbMargin() As Thickness
        Get
            Return New Thickness With {
                .Left = ReactiveWidth * LeftBound,
                .Right = ReactiveWidth * (1 - RightBound),
                .Top = 0,
                .Bottom = 0
            }
        End Get
    End Property

    Public ReadOnly Property ThumbWidth() As Double
        Get
            Return ReactiveWidth * (RightBound - LeftBound)
        End Get
    End Property

    Private Sub ZoomScroller_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ReactiveWidth = Me.ActualWidth
        ' 24 pixels as a fraction of the width (0.1 at width 240): the smallest gap kept between a
        ' dragged edge and the opposite resting threshold.
        _ThumbBuffer = 24 / Me.ActualWidth
    End Sub

    ''' <summary>
    ''' Moves the left edge by the drag as a fraction of the width, kept between 0 and THRESHOLD_MAX
    ''' minus the buffer. With Shift held, the right edge moves the opposite way, so the thumb zooms
    ''' about its centre.
    ''' </summary>
    Private Sub OnZoomLeft(sender As Object, e As Primitives.DragDeltaEventArgs)
        If Not _Ready Then CalculateScope()
        Dim movePercentage# = e.HorizontalChange / Me.ActualWidth
        LeftBound = Math.Min(Math.Max(LeftBound + movePercentage, 0), THRESHOLD_MAX - _ThumbBuffer)
        If Keyboard.Modifiers And ModifierKeys.Shift Then
            RightBound = Math.Max(Math.Min(RightBound - movePercentage, 1), THRESHOLD_MIN + _ThumbBuffer)
        End If
        ReportNewValues()
    End Sub

    Private Sub OnZoomRight(sender As Object, e As Primitives.DragDeltaEventArgs)
        If Not _Ready Then CalculateScope()
        Dim movePercentage# = e.HorizontalChange / Me.ActualWidth
        RightBound = Math.Max(Math.Min(RightBound + movePercentage, 1), THRESHOLD_MIN + _ThumbBuffer)
        If Keyboard.Modifiers And ModifierKeys.Shift Then
            LeftBound = Math.Min(Math.Max(LeftBound - movePercentage, 0), THRESHOLD_MAX - _ThumbBuffer)
        End If
        ReportNewValues()
    End Sub

    ''' <summary>
    ''' Pans by moving both edges by the same fraction. Each edge is clamped on its own.
    ''' </summary>
    Private Sub OnDrag(sender As Object, e As Primitives.DragDeltaEventArgs)
        If Not _Ready Then CalculateScope()
        Dim movePercentage# = e.HorizontalChange / Me.ActualWidth
        LeftBound = Math.Min(Math.Max(LeftBound + movePercentage, 0), THRESHOLD_MAX)
        RightBound = Math.Max(Math.Min(RightBound + movePercentage, 1), THRESHOLD_MIN)
        ReportNewValues()
    End Sub

    ''' <summary>
    ''' Widens the window by its own width on each side: ValueLow 5000 and ValueHigh 5070 give a
    ''' scope of 4930 to 5140.
    ''' </summary>
    Private Sub CalculateScope()
        _ScopeLow = ValueLow - (ValueHigh - ValueLow)
        _ScopeHigh = ValueHigh + (ValueHigh - ValueLow)
        If _Ready = False Then _Ready = True
    End Sub

    Public Sub Repaint()
        _Repainting = True
        StartResetAnimation()
    End Sub

    ''' <summary>
    ''' Maps the edges into the scope: with 4930 to 5140, LeftBound 0.33 gives 4999.3. Values are
    ''' written only when both stay within ValueMin to ValueMax, and never while a reset runs.
    ''' </summary>
    Private Sub ReportNewValues()
        If _Resetting = False Then
            Try
                _Reporting = True
                Dim scopeForRealValues# = _ScopeHigh - _ScopeLow
                Dim newRealLowValue# = _ScopeLow + LeftBound * scopeForRealValues
                Dim newRealHighValue# = _ScopeLow + RightBound * scopeForRealValues
                If newRealLowValue >= ValueMin AndAlso newRealHighValue <= ValueMax Then
                    ValueLow = newRealLowValue
                    ValueHigh = newRealHighValue
                End If
                _Reporting = False
            Catch ex As Exception
                _Reporting = False
            End Try
        End If
    End Sub

    Private Sub OnDragCompleted(sender As Object, e As DragCompletedEventArgs)
        StartResetAnimation()
    End Sub

    Private _ResetGeneration% = 0

    Private Sub StartResetAnimation()
        _ResetGeneration += 1
        ' The continuation runs on the calling synchronization context, the same thread that reads
        ' the flags.
        ResetPositions().ContinueWith(AddressOf ResetAnimationDone, TaskScheduler.FromCurrentSynchronizationContext())
    End Sub

    Private Sub ResetAnimationDone(obj As Task(Of Boolean))
        ' A reset replaced by a newer one leaves the flags to that newer reset.
        If obj.Status = TaskStatus.RanToCompletion AndAlso Not obj.Result Then Return
        ' A finished reset, or one that failed, clears both flags.
        _Resetting = False
        _Repainting = False
    End Sub

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Freezing the scope at drag start keeps the mapping fixed while ValueLow and ValueHigh change
    ''' with each delta.
    ''' </summary>
    Private Sub OnDragStarted(sender As Object, e As DragStartedEventArgs)
        CalculateScope()
    End Sub
#End Region


#Region "Skips"

    Private Function SkipDistance#()
        ' 3.3% of the scope, e.g. 6.93 for a scope of 210.
        Return (_ScopeHigh - _ScopeLow) * 0.033
    End Function

    ''' <summary>
    ''' Shifts the window only if it stays strictly inside ValueMin to ValueMax. Once ready, each
    ''' value assignment fires RangeChanged and restarts the reset, and the later restart supersedes
    ''' the earlier one. The scope ends are then set at once.
    ''' </summary>
    Private Sub Skip(ByVal [by] As Double)
        Dim newHigh# = ValueHigh + [by]
        Dim newLow# = ValueLow + [by]
        If newLow > ValueMin AndAlso newHigh < ValueMax Then
            ValueHigh = newHigh
            ValueLow = newLow
            CalculateScope()
            LowerBound = _ScopeLow
            HigherBound = _ScopeHigh
        End If
    End Sub

    Private Sub SkipLeft(sender As Object, e As RoutedEventArgs)
        Skip(-SkipDistance())
    End Sub

    Private Sub SkipRight(sender As Object, e As RoutedEventArgs)
        Skip(SkipDistance())
    End Sub
#End Region

    Public Overrides Function ToString() As String
        Return String.Format("[{0} - {1}  |  {2} - {3}]", ValueLow.ToString, LeftBound.ToString, RightBound.ToString, ValueHigh.ToString)
    End Function

#Region "Resets"
    ''' <summary>
    ''' Runs synchronously up to the first Await, so the scope and _Resetting are set before
    ''' StartResetAnimation returns. With LeftBound 0.13, the distance to THRESHOLD_MIN 0.33 is 0.2;
    ''' at AnimationSpeed 1 this gives 0.2 × 100 + 1 = 21 frames. A repaint uses one frame.
    ''' </summary>
    Private Async Function ResetPositions() As Task(Of Boolean)
        Dim generation% = _ResetGeneration
        CalculateScope()
        _Resetting = True
        Dim startLow# = THRESHOLD_MIN - LeftBound
        Dim startHigh# = THRESHOLD_MAX - RightBound
        Dim startScopeLow# = Math.Abs(_ScopeHigh - HigherBound)
        Dim startScopeHigh# = Math.Abs(_ScopeLow - LowerBound)
        Dim frames% = CInt(Math.Max(Math.Abs(startLow), Math.Abs(startHigh)) * AnimationSpeed * 100) + 1
        If _Repainting = True Then frames = 1
        Dim stepLow# = startLow / frames
        Dim stepHigh# = startHigh / frames
        ' Each scope step is that bound's distance to its own scope end divided by frames. The
        ' direction is chosen on each frame.
        Dim stepScopeLow# = startScopeHigh / frames
        Dim stepScopeHigh# = startScopeLow / frames
        For I = 1 To frames
            Await Task.Delay(FRAMETIME)
            ' A newer reset has started, so this one stops where it is.
            If generation <> _ResetGeneration Then Return False
            LeftBound += stepLow
            RightBound += stepHigh
            If LowerBound > _ScopeLow Then
                LowerBound -= stepScopeLow
            Else
                LowerBound += stepScopeLow
            End If
            If HigherBound > _ScopeHigh Then
                HigherBound -= stepScopeHigh
            Else
                HigherBound += stepScopeHigh
            End If
        Next
        Return True
    End Function
#End Region


    Public Sub RaisePropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub
End Class
