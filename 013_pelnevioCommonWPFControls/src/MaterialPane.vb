' Implements a pane whose width and state are driven through dependency properties and a private
' state field. PaneWidth is a fraction that callers or bindings set; its changes move the pane
' between opening, opened, minified and closing, switch IsContentVisible, and, once it drops below
' the close threshold, report the close to the DataContext's PaneWrapper. OpenWidth holds the
' pixel width of an opened pane. Toggling IsMaxified animates OpenWidth to MaxifyWidth and back,
' and a user resize while the pane is opened is saved into OpenWidth and clears IsMaxified without
' animating. The close command asks the PaneWrapper first and sets IsOpened to False when it
' agrees.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media.Animation
Imports GalaSoft.MvvmLight.CommandWpf
Public Class NewMaterialPane
    Inherits HeaderedContentControl
    Implements INotifyPropertyChanged

    Private Shared ReadOnly log As New Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger())
    ''' <summary>
    ''' States stored in _PaneState. OnRenderSizeChanged acts only in Opened, so Animating also
    ''' keeps the saved width from being overwritten by frames of a running animation.
    ''' </summary>
    Public Enum PaneDisplayStates
        Opening
        Opened
        Minified
        Maxified
        Closing
        Closed
        Animating
    End Enum


    ''' <summary>
    ''' Default PaneWidth and the boundary for destruction. Only a value strictly below -1 destroys
    ''' the pane, so the default of -1 never triggers it.
    ''' </summary>
    Const CLOSE_THRESHOLD As Double = (-1)
    Public Shared ReadOnly PaneWidthProperty As DependencyProperty =
        DependencyProperty.Register("PaneWidth",
                                    GetType(Double),
                                    GetType(NewMaterialPane),
                                    New PropertyMetadata(CLOSE_THRESHOLD,
                                                         AddressOf PaneWidthChanged))

    ''' <summary>
    ''' Starts as Opening, so render-size changes are ignored until PaneWidth first reaches exactly
    ''' 1.
    ''' </summary>
    Private _PaneState As PaneDisplayStates = PaneDisplayStates.Opening

    Private _ClosePaneCommand As System.Windows.Input.ICommand = New RelayCommand(AddressOf ClosePaneExecute, False)
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Set only inside UnMaxify, so the IsMaxified change it causes runs neither Maxify nor
    ''' Restore.
    ''' </summary>
    Private _SuspendMaxification As Boolean = False
    Private Sub RaisePropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    Public Property PaneWidth As Double
        Get
            Return GetValue(PaneWidthProperty)
        End Get
        Set(value As Double)
            SetValue(PaneWidthProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Captures resizes made while the pane is opened. A new actual width that differs from
    ''' OpenWidth becomes the new OpenWidth, and the maxified flag is dropped with no restore
    ''' animation. In any other state the size changes are ignored, including each frame while
    ''' AnimWidthTo runs.
    ''' </summary>
    Protected Overrides Sub OnRenderSizeChanged(sizeInfo As SizeChangedInfo)
        If sizeInfo.WidthChanged = True Then
            If _PaneState = PaneDisplayStates.Opened Then
                If OpenWidth <> sizeInfo.NewSize.Width Then
                    OpenWidth = sizeInfo.NewSize.Width
                    UnMaxify()
                End If
            End If
        End If
        MyBase.OnRenderSizeChanged(sizeInfo)
    End Sub
    Private Shared Sub PaneWidthChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try

            ' A positive delta means the fraction shrank; for example, 1 to 0.8 gives 0.2, so the
            ' pane is closing and its content is hidden at once. A growing value marks the pane as
            ' opening, but its content stays hidden until the value reaches exactly 1.
            Dim _delta = CDbl(e.OldValue) - CDbl(e.NewValue)

            If _delta > 0 Then 'Closing
                CType(d, NewMaterialPane)._PaneState = PaneDisplayStates.Closing
                CType(d, NewMaterialPane).IsContentVisible = False
            ElseIf _delta < 0 Then 'opening
                CType(d, NewMaterialPane)._PaneState = PaneDisplayStates.Opening
            End If


            ' The end states use exact comparisons. Only precisely 1 makes the pane Opened and
            ' shows its content, only precisely 0 marks it Minified, and any value below -1
            ' destroys it. Values in between keep the Closing or Opening state set above.
            If CDbl(e.NewValue) < CLOSE_THRESHOLD Then
                CType(d, NewMaterialPane).Destroy()
            ElseIf CDbl(e.NewValue) = 1 Then '100%
                CType(d, NewMaterialPane)._PaneState = PaneDisplayStates.Opened
                CType(d, NewMaterialPane).IsContentVisible = True
            ElseIf CDbl(e.NewValue) = 0 Then
                CType(d, NewMaterialPane)._PaneState = PaneDisplayStates.Minified

            End If

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The Closed check ensures the wrapper's OnClosed runs once, even if PaneWidth keeps changing
    ''' below the threshold.
    ''' </summary>
    Private Sub Destroy()
        If _PaneState <> PaneDisplayStates.Closed Then
            _PaneState = PaneDisplayStates.Closed
            If ContentWrapper IsNot Nothing Then
                ContentWrapper.OnClosed(ContentWrapper.ID)
            End If
        End If
    End Sub
    Public ReadOnly Property ClosePaneCommand As Input.ICommand
        Get
            Return _ClosePaneCommand
        End Get
    End Property

    ''' <summary>
    ''' Is Nothing when the DataContext is not a PaneWrapper. Destroy and the close command then
    ''' skip their wrapper calls.
    ''' </summary>
    Private ReadOnly Property ContentWrapper As PaneWrapper
        Get
            Return TryCast(Me.DataContext, PaneWrapper)
        End Get
    End Property
    Public Shared ReadOnly OpenWidthProperty As DependencyProperty =
        DependencyProperty.Register("OpenWidth",
                                    GetType(Double),
                                    GetType(NewMaterialPane),
                                    New FrameworkPropertyMetadata(600.0, FrameworkPropertyMetadataOptions.AffectsRender))

    ''' <summary>
    ''' The setter uses SetCurrentValue, so a binding or style value on OpenWidth stays in place
    ''' rather than being replaced by a local value.
    ''' </summary>
    Public Property OpenWidth As Double
        Get
            Return Me.GetValue(OpenWidthProperty)
        End Get
        Set(value As Double)
            SetCurrentValue(OpenWidthProperty, value)
        End Set
    End Property
    Public Shared ReadOnly CollapsedWidthProperty As DependencyProperty =
        DependencyProperty.Register("CollapsedWidth",
                                    GetType(Double),
                                    GetType(NewMaterialPane),
                                    New PropertyMetadata(24.0))

    Public Property CollapsedWidth As Double
        Get
            Return GetValue(CollapsedWidthProperty)
        End Get
        Set(value As Double)
            SetValue(CollapsedWidthProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Set only from PaneWidthChanged: False as soon as the pane starts shrinking, True when
    ''' PaneWidth reaches exactly 1.
    ''' </summary>
    Public Shared ReadOnly IsContentVisibleProperty As DependencyProperty =
    DependencyProperty.Register("IsContentVisible",
                                GetType(Boolean),
                                GetType(NewMaterialPane),
                                New PropertyMetadata(False))

    Public Property IsContentVisible As Boolean
        Get
            Return GetValue(IsContentVisibleProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsContentVisibleProperty, value)
        End Set
    End Property

    Public Shared ReadOnly MaxifyWidthProperty As DependencyProperty =
    DependencyProperty.Register("MaxifyWidth",
                                GetType(Double),
                                GetType(NewMaterialPane),
                                New PropertyMetadata(100.0))

    Public Property MaxifyWidth As Double
        Get
            Return GetValue(MaxifyWidthProperty)
        End Get
        Set(value As Double)
            SetValue(MaxifyWidthProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Starts True. This class only ever sets it to False, and only from the close command.
    ''' </summary>
    Public Shared ReadOnly IsOpenedProperty As DependencyProperty =
                                                   DependencyProperty.Register("IsOpened",
                                                                               GetType(Boolean),
                                                                               GetType(NewMaterialPane),
                                                                               New PropertyMetadata(True))

    Public Property IsOpened As Boolean
        Get
            Return GetValue(IsOpenedProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsOpenedProperty, value)
        End Set
    End Property

#Region "IsMinified Property"

    Public Shared ReadOnly IsMinifiedProperty As DependencyProperty =
                                                  DependencyProperty.Register("IsMinified",
                                                                              GetType(Boolean),
                                                                              GetType(NewMaterialPane),
                                                                              New PropertyMetadata(False))

    Public Property IsMinified As Boolean
        Get
            Return GetValue(IsMinifiedProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsMinifiedProperty, value)
        End Set
    End Property
#End Region

    Public Shared ReadOnly IsMaxifiedProperty As DependencyProperty =
                                                                      DependencyProperty.Register("IsMaxified",
                                                                                                  GetType(Boolean),
                                                                                                  GetType(NewMaterialPane),
                                                                                                  New PropertyMetadata(False, AddressOf IsMaxifiedChanged))

    Private _RestoreWidth As Double
    Public Property IsMaxified As Boolean
        Get
            Return GetValue(IsMaxifiedProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsMaxifiedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' True runs Maxify and False runs Restore; both do nothing while _SuspendMaxification is set.
    ''' </summary>
    Private Shared Sub IsMaxifiedChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            Dim _this = TryCast(d, NewMaterialPane)
            If _this Is Nothing Then Return

            If e.NewValue Then
                _this.Maxify()
            Else
                _this.Restore()

            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Saves the current OpenWidth for Restore, then animates to MaxifyWidth minus the left and
    ''' right margins. For example, 100 minus margins of 8 and 8 gives 84.
    ''' </summary>
    Private Sub Maxify()
        If Not _SuspendMaxification Then
            _RestoreWidth = OpenWidth
            AnimWidthTo(MaxifyWidth - Margin.Left - Margin.Right)
        End If
    End Sub
    Private Sub UnMaxify()
        _SuspendMaxification = True
        IsMaxified = False
        _SuspendMaxification = False
    End Sub
    Private Sub Restore()
        If Not _SuspendMaxification Then
            AnimWidthTo(_RestoreWidth)
        End If
    End Sub

    ''' <summary>
    ''' Animates OpenWidth over 300 ms with a circle ease. On completion the animation is removed
    ''' first so the base value shows again. OpenWidth is then set to the target so the width does
    ''' not snap back, and the state returns to Opened.
    ''' </summary>
    Private Sub AnimWidthTo(newWidth As Double)
        _PaneState = PaneDisplayStates.Animating
        Dim _anim As New System.Windows.Media.Animation.DoubleAnimation(newWidth, New Duration(TimeSpan.FromMilliseconds(300)))
        _anim.EasingFunction = New CircleEase()
        AddHandler _anim.Completed, Sub(s, e)
                                        BeginAnimation(OpenWidthProperty, Nothing)
                                        OpenWidth = newWidth
                                        _PaneState = PaneDisplayStates.Opened
                                    End Sub
        BeginAnimation(OpenWidthProperty, _anim)
    End Sub
    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(NewMaterialPane), New FrameworkPropertyMetadata(GetType(NewMaterialPane)))


    End Sub

    ''' <summary>
    ''' Calls OnClosingAsync(True) on the wrapper and sets IsOpened to False only if the result is
    ''' True. If the call throws, the error is logged and the pane is closed anyway. Without a
    ''' PaneWrapper as DataContext nothing happens.
    ''' </summary>
    Private Async Sub ClosePaneExecute()
        Try
            If ContentWrapper IsNot Nothing Then
                Dim close = Await ContentWrapper.OnClosingAsync(True)
                If close Then
                    IsOpened = False
                End If
            End If
        Catch ex As Exception
            log.Error(ex, "Error on Closing Pane", Nothing)
            IsOpened = False
        End Try


    End Sub

End Class

''' <summary>
''' Interpolates geometrically from values(1) to values(2) by the fraction values(0), as start times
''' (end/start)^pct. With start 24, end 600 and pct 0.5, the ratio 25 has square root 5, giving 120,
''' where a straight-line blend would give 312. A pct of 0 gives 24 and a pct of 1 gives 600. A
''' value that cannot convert to Double, or fewer than three values, ends in the catch and yields
''' 1.0.
''' </summary>
<ValueConversion(GetType(Double), GetType(Double))>
Public Class PaneWidthConverter
    Implements IMultiValueConverter
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        Try
            Dim _pct As Double = values(0)
            Dim _start As Double = values(1)
            Dim _end As Double = values(2)

            Return _start * ((_end / _start) ^ _pct)

        Catch ex As Exception
        End Try
        Return 1.0

    End Function

    ''' <summary>
    ''' Only one-way use is supported; converting back throws.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
