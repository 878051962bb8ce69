' Lets a Thumb drag resize another element, and can collapse that element once a shrinking size
' crosses a lower threshold. Setting the attached ResizeHelper property on a Thumb hooks the
' Thumb's DragDelta and DragCompleted events to a helper instance. Setting ResizeTarget binds the
' target's Width or Height into a Threshold, whose ThresholdReached event drives collapsing and
' re-showing. PreviewItemWidthConverter separately scales an item container's width so that a
' given longest side fits.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media.Animation
Imports pelnevio.Common.Logging

''' <summary>
''' One instance serves one Thumb at a time. Its drag flags and cached last size are per-instance
''' state that all resize calls share.
''' </summary>
Public Class ResizeHelper
    Inherits DependencyObject




    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)
    ''' <summary>
    ''' Attached to a Thumb. The changed callback moves the helper's event subscriptions from the
    ''' previous Thumb to the new one.
    ''' </summary>
    Public Shared ReadOnly ResizeHelperProperty As DependencyProperty = DependencyProperty.RegisterAttached(
                                "ResizeHelper",
                                GetType(ResizeHelper),
                                GetType(ResizeHelper),
                                New PropertyMetadata( AddressOf ResizeHelperChanged))

    Public Shared Function GetResizeHelper(ByVal element As DependencyObject) As ResizeHelper
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        Return element.GetValue(ResizeHelperProperty)
    End Function

    Public Shared Sub SetResizeHelper(ByVal element As DependencyObject, ByVal value As ResizeHelper)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        element.SetValue(ResizeHelperProperty, value)
    End Sub

    Private Shared Sub ResizeHelperChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim OldControl As ResizeHelper = TryCast(e.OldValue, ResizeHelper)
        ' The old helper is detached only if it still points at this element, so a helper already
        ' moved to another Thumb keeps that one.
        If OldControl IsNot Nothing AndAlso OldControl.Thumb Is d Then OldControl.Thumb = Nothing
        Dim Control As ResizeHelper = e.NewValue
        If Control IsNot Nothing Then Control.Thumb = TryCast(d, System.Windows.Controls.Primitives.Thumb)

    End Sub

    ''' <summary>
    ''' The changed callback reads CollapseTargetThreshold and ResizeDirection, so set both before
    ''' this property.
    ''' </summary>
    Public Shared ReadOnly ResizeTargetProperty As DependencyProperty = DependencyProperty.Register("ResizeTarget", GetType(FrameworkElement), GetType(ResizeHelper), New PropertyMetadata(AddressOf ResizeTargetChanged))
    Public Property ResizeTarget() As FrameworkElement
        Get
            Return GetValue(ResizeTargetProperty)
        End Get
        Set
            SetValue(ResizeTargetProperty, Value)
        End Set
    End Property
    ''' <summary>
    ''' Both and None have no case in CatchDragDelta, so dragging never resizes with them.
    ''' </summary>
    Public Enum ResizeDirections
        None
        HorizontallyRight
        HorizontallyLeft
        VerticallyBottom
        VerticallyTop
        Both
    End Enum
    Public Property ResizeDirection As ResizeDirections
    ''' <summary>
    ''' Optional. When null, ResizeTargetChanged makes no binding and the target never collapses.
    ''' </summary>
    Public Property CollapseTargetThreshold As DoubleThreshold
    ''' <summary>
    ''' Hysteresis for drag deltas: a delta of at least the start offset begins resizing, and a
    ''' delta no larger than the stop offset ends it. With 6 and 3, deltas of 4 are ignored until a
    ''' 6 arrives, then resize until a delta of 3 or less.
    ''' </summary>
    Public Property MinHorizontalStartOffset As Double = 6
    Public Property MinHorizontalStopOffset As Double = 3

    Public Property MinVerticalStartOffset As Double = 6
    Public Property MinVerticalStopOffset As Double = 3


    ''' <summary>
    ''' Set when the target collapses and cleared on DragCompleted, so a collapse ignores the rest
    ''' of the current drag.
    ''' </summary>
    Private DeferResizingOperation As Boolean = False
    ''' <summary>
    ''' Handles only state changes reported by the threshold. Below shrinks the target to 0 on its
    ''' axis and collapses it; Above makes it visible again without changing its size.
    ''' </summary>
    Private Sub ThresholdReached(ByVal sender As Object, ByVal e As ThresholdReachedEventArgs(Of Double))
        If e.ThresholdState = ThresholdStates.BelowThreshold Then
            Select Case ResizeDirection
                Case ResizeDirections.HorizontallyLeft, ResizeDirections.HorizontallyRight
                    DoResizeToHor(0)
                Case ResizeDirections.VerticallyBottom, ResizeDirections.VerticallyTop
                    DoResizeToVert(0)
            End Select
            ' Collapsing happens for every direction, including Both and None, which get no size
            ' change.
            ResizeTarget.Visibility = Visibility.Collapsed
            DeferResizingOperation = True
        ElseIf e.ThresholdState = ThresholdStates.AboveThreshold Then
            ResizeTarget.Visibility = Visibility.Visible
        End If
    End Sub


    Private _Thumb As System.Windows.Controls.Primitives.Thumb
    ''' <summary>
    ''' Swapping the Thumb unhooks the previous Thumb's handlers first, so events never reach the
    ''' helper twice or from a stale Thumb.
    ''' </summary>
    Public Property Thumb As System.Windows.Controls.Primitives.Thumb
        Get
            Return _Thumb
        End Get
        Set(ByVal value As System.Windows.Controls.Primitives.Thumb)
            If _Thumb IsNot Nothing Then
                RemoveHandler _Thumb.DragDelta, AddressOf CatchDragDelta
                RemoveHandler _Thumb.DragCompleted, AddressOf CatchDragCompleted
            End If
            _Thumb = value
            If _Thumb IsNot Nothing Then
                AddHandler _Thumb.DragDelta, AddressOf CatchDragDelta
                AddHandler _Thumb.DragCompleted, AddressOf CatchDragCompleted
            End If
        End Set
    End Property

    ''' <summary>
    ''' Ends the deferral started by a collapse, so the next drag resizes again.
    ''' </summary>
    Private Sub CatchDragCompleted(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.DragCompletedEventArgs)
        DeferResizingOperation = False
    End Sub

    ''' <summary>
    ''' Runs once per ResizeTarget assignment. Each run adds one more ThresholdReached handler to
    ''' the same threshold.
    ''' </summary>
    Private Shared Sub ResizeTargetChanged(ByVal d As System.Windows.DependencyObject, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        Dim Control As ResizeHelper = TryCast(d, ResizeHelper)
        ' CollapseTargetThreshold and ResizeDirection must already be set when ResizeTarget
        ' changes, or no size binding is made and the target never collapses.
        If Control.CollapseTargetThreshold IsNot Nothing Then
            ' Width is used for horizontal directions and also for Both and None.
            Dim sizePropertyName As String = "Width"
            If Control.ResizeDirection = ResizeDirections.VerticallyBottom OrElse Control.ResizeDirection = ResizeDirections.VerticallyTop Then
                sizePropertyName = "Height"
            End If
            Dim binding As New Binding()
            With binding
                .Path = New PropertyPath(sizePropertyName)
                ' The source is the new target element, so the threshold follows that element's
                ' size.
                .Source = e.NewValue
                .Mode = BindingMode.OneWay
                .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
            End With
            ' Every Width (or Height for vertical directions) change, including those made by
            ' dragging, feeds the threshold's CurrentValue.
            BindingOperations.SetBinding(Control.CollapseTargetThreshold, Threshold(Of Double).CurrentValueProperty, binding)
            AddHandler Control.CollapseTargetThreshold.ThresholdReached, AddressOf Control.ThresholdReached
        End If

    End Sub

    ''' <summary>
    ''' Zero means "not measured yet". The getter below reloads both dimensions from the target's
    ''' actual size when either is zero.
    ''' </summary>
    Private _LastSize As New Size(0, 0)
    Private ReadOnly Property LastSize As Size
        Get
            ' After a collapse Width is 0, so the next drag starts from the target's ActualWidth,
            ' which a collapsed element reports as 0.
            If _LastSize.Height = 0 OrElse _LastSize.Width = 0 Then
                _LastSize = New Size(ResizeTarget.ActualWidth, ResizeTarget.ActualHeight)
            End If
            Return _LastSize
        End Get
    End Property

    ''' <summary>
    ''' Left and top handles negate the delta, so dragging away from the target's edge grows it.
    ''' With ResizeDirection HorizontallyLeft and HorizontalChange -10, the width grows by 10.
    ''' </summary>
    Private Sub CatchDragDelta(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.DragDeltaEventArgs)
        If DeferResizingOperation = False Then
            Select Case ResizeDirection
                Case ResizeDirections.VerticallyBottom
                    ResizeVertically(e.VerticalChange)
                Case ResizeDirections.VerticallyTop
                    ResizeVertically(-e.VerticalChange)
                Case ResizeDirections.HorizontallyRight
                    ResizeHorizontally(e.HorizontalChange)
                Case ResizeDirections.HorizontallyLeft
                    ResizeHorizontally(-e.HorizontalChange)

            End Select
        End If
    End Sub

    Private ResizingHorizontally As Boolean = False
    ''' <summary>
    ''' Each delta is added to the last recorded width. From width 200, a delta of 8 starts resizing
    ''' at 208. A following delta of 2 still resizes to 210 and then stops, so the next delta must
    ''' again reach MinHorizontalStartOffset.
    ''' </summary>
    Sub ResizeHorizontally(ByVal distance As Double)
        If ResizingHorizontally = False Then
            If Math.Abs(distance) >= MinHorizontalStartOffset Then
                ResizingHorizontally = True
                DoResizeToHor(distance + LastSize.Width)
            End If
        Else
            DoResizeToHor(distance + LastSize.Width)
            If Math.Abs(distance) <= MinHorizontalStopOffset Then
                ResizingHorizontally = False
            End If
        End If

    End Sub

    Private Sub DoResizeToHor(ByVal newDesiredWidth As Double)
        Try
            ' Clears any running Width animation so the new value is not overridden by it. A
            ' failure here is only logged and resizing continues.
            DirectCast(ResizeTarget, IAnimatable).BeginAnimation(FrameworkElement.WidthProperty, Nothing)
        Catch ex As Exception
            log.Debug("ErrorToString")
        End Try
        ' A value outside [max(MinWidth, 0), MaxWidth] is dropped rather than clamped, so the
        ' width stays where it was.
        If newDesiredWidth >= Math.Max(ResizeTarget.MinWidth, 0) AndAlso newDesiredWidth <= ResizeTarget.MaxWidth Then
            ResizeTarget.SetCurrentValue(FrameworkElement.WidthProperty, newDesiredWidth)
        End If
        ' Width is NaN when the target is auto-sized, so the rendered width is stored instead.
        ' Storing this keeps the next delta relative to the size actually in effect.
        _LastSize.Width = If(Double.IsNaN(ResizeTarget.Width), ResizeTarget.ActualWidth, ResizeTarget.Width)
    End Sub

    Private ResizingVertically As Boolean = False
    ''' <summary>
    ''' Same start and stop hysteresis as ResizeHorizontally, applied to Height with the vertical
    ''' offsets.
    ''' </summary>
    Sub ResizeVertically(ByVal distance As Double)
        If ResizingVertically = False Then
            If Math.Abs(distance) >= MinVerticalStartOffset Then
                ResizingVertically = True
                DoResizeToVert(distance + LastSize.Height)
            End If
        Else
            DoResizeToVert(distance + LastSize.Height)
            If Math.Abs(distance) <= MinVerticalStopOffset Then
                ResizingVertically = False
            End If
        End If
    End Sub

    Private Sub DoResizeToVert(newDesiredHeight As Double)
        Try
            DirectCast(ResizeTarget, IAnimatable).BeginAnimation(FrameworkElement.HeightProperty, Nothing)
        Catch ex As Exception
            log.Debug("ErrorToString")
        End Try
        If newDesiredHeight >= Math.Max(ResizeTarget.MinHeight, 0) AndAlso newDesiredHeight <= ResizeTarget.MaxHeight Then
            ' Unlike DoResizeToHor, this assigns a local value instead of calling SetCurrentValue,
            ' so any binding on Height is replaced.
            ResizeTarget.Height = newDesiredHeight
        End If
        _LastSize.Height = If(Double.IsNaN(ResizeTarget.Height), ResizeTarget.ActualHeight, ResizeTarget.Height)
    End Sub
End Class

''' <summary>
''' Gives Threshold(Of Double) a non-generic type name, the type that CollapseTargetThreshold
''' expects.
''' </summary>
Public Class DoubleThreshold
    Inherits Threshold(Of Double)

End Class

''' <summary>
''' Reports crossings of a band between LowerThreshold and HigherThreshold as CurrentValue moves.
''' Values inside the band leave the state unchanged.
''' </summary>
Public Class Threshold(Of T As IComparable)
    Inherits DependencyObject

    Public Property LowerThreshold As T
    Public Property HigherThreshold As T

    Public Event ThresholdReached(ByVal sender As Object, ByVal e As ThresholdReachedEventArgs(Of T))

    Public Shared ReadOnly CurrentValueProperty As DependencyProperty = DependencyProperty.Register("CurrentValue", GetType(T), GetType(Threshold(Of T)), New PropertyMetadata(New PropertyChangedCallback(AddressOf OnCurrentValueChanged)))


    Public Property CurrentValue As T
        Get
            Return GetValue(CurrentValueProperty)
        End Get
        Set(ByVal value As T)
            SetValue(CurrentValueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Direction matters: only a falling value can report Below and only a rising one can report
    ''' Above. With bounds 50 and 60, a move from 55 to 45 reports Below, and 45 to 40 raises
    ''' nothing new. A later move from 40 to 65 reports Above. Any exception is swallowed.
    ''' </summary>
    Private Shared Sub OnCurrentValueChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Try
            Dim cntrl As Threshold(Of T) = TryCast(d, Threshold(Of T))

            If cntrl IsNot Nothing Then
                Dim newValue As T = e.NewValue
                Dim oldValue As T = e.OldValue
                If newValue.CompareTo(oldValue) < 0 Then
                    If newValue.CompareTo(cntrl.LowerThreshold) < 0 Then cntrl.SetState(ThresholdStates.BelowThreshold)
                ElseIf newValue.CompareTo(oldValue) > 0 Then
                    If newValue.CompareTo(cntrl.HigherThreshold) > 0 Then cntrl.SetState(ThresholdStates.AboveThreshold)
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Raises the event only on an actual state change, so repeated crossings in the same direction
    ''' fire once.
    ''' </summary>
    Private Sub SetState(ByVal newThresholdState As ThresholdStates)
        If newThresholdState <> CurrentState Then
            CurrentState = newThresholdState
            RaiseEvent ThresholdReached(Me, New ThresholdReachedEventArgs(Of T) With {.BreakingValue = CurrentValue, .ThresholdState = newThresholdState})
        End If

    End Sub

    ''' <summary>
    ''' Starts as Undefinded, so the first Below or Above always counts as a change.
    ''' </summary>
    Public Shared ReadOnly CurrentStateProperty As DependencyProperty = DependencyProperty.Register("CurrentState", GetType(ThresholdStates), GetType(Threshold(Of T)), New PropertyMetadata(ThresholdStates.Undefinded))

    Public Property CurrentState As ThresholdStates
        Get
            Return GetValue(CurrentStateProperty)
        End Get
        Set(ByVal value As ThresholdStates)
            SetValue(CurrentStateProperty, value)
        End Set
    End Property

End Class

Public Class ThresholdReachedEventArgs(Of T As IComparable)
    Inherits EventArgs

    Public Property BreakingValue As T
    Public Property ThresholdState As ThresholdStates
End Class

#Region "Converters"


''' <summary>
''' Multi-binding inputs are expected in this order: item, ItemsControl, maximum longest side,
''' source width, source height.
''' </summary>
Public Class PreviewItemWidthConverter
    Implements IMultiValueConverter

    Public Property Margin As Double = 0

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        Try

            Dim item = values(0)
            Dim carousel As ItemsControl = values(1)
            Dim ItemActualWidth = 0.0
            ' Throws if the item has no ContentPresenter container yet. The catch below then
            ' returns 0.
            ItemActualWidth = CType(carousel.ItemContainerGenerator.ContainerFromItem(item), ContentPresenter).GetActualSize.Width
            Dim MaxLongestSide As Double = values(2)
            Dim width As Double = values(3)
            Dim height As Double = values(4)
            Dim res As Double = MaxLongestSide
            ' Scales by the larger of width and height, with ties taking the height branch. For an
            ' item 300 wide, a longest side of 100, width 400 and height 200, the result is 300 ×
            ' 100 / 400 = 75. If neither side is positive, MaxLongestSide is used unscaled.
            If width > height And width > 0 Then
                res = ItemActualWidth * (MaxLongestSide / width)
            ElseIf height > 0 Then
                res = ItemActualWidth * (MaxLongestSide / height)
            End If
            ' The margin is removed from both sides and the result never goes below 0. With Margin
            ' 5, the 75 above becomes 65.
            Return Math.Max(res - Margin * 2, 0)
        Catch ex As Exception
            log.Warn(ex, "Error while calculating Previewwidth")
            Return 0.0
        End Try

    End Function

    ''' <summary>
    ''' Only the forward conversion works; any binding that writes back through this converter gets
    ''' the exception.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class


#End Region
