Imports System.Windows.Media
Imports System.Windows

Public Class NewTickBar
    Inherits Controls.Control
    Sub New()
    End Sub

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(NewTickBar), New FrameworkPropertyMetadata(GetType(NewTickBar)))
    End Sub

    Protected Overrides Sub OnRenderSizeChanged(sizeInfo As System.Windows.SizeChangedInfo)
        MyBase.OnRenderSizeChanged(sizeInfo)
        ' Tick positions depend on RenderSize, so without this the control would keep the drawing
        ' made for its old size.
        InvalidateVisual()
    End Sub

    Dim _MinorPenBrush As New Pen(New SolidColorBrush(Colors.LightGray), 1)
    ReadOnly Property MinorPenBrush As Pen
        Get
            Return _MinorPenBrush
        End Get


    End Property

    Dim _MajorPenBrush As New Pen(New SolidColorBrush(Colors.Black), 1)
    ReadOnly Property MajorPenBrush As Pen
        Get
            Return _MajorPenBrush
        End Get

    End Property

    ''' <summary>
    ''' With these defaults the loop draws 51 ticks: 50000, 51000, and so on up to 100000.
    ''' </summary>
    Dim _Minimum As Double = 50000
    ReadOnly Property Minimum As Double
        Get
            Return _Minimum
        End Get

    End Property

    Dim _Maximum As Double = 100000
    ReadOnly Property Maximum As Double
        Get
            Return _Maximum
        End Get

    End Property

    Dim _Frequency As Double = 1000
    ReadOnly Property Frequency As Double
        Get
            Return _Frequency
        End Get

    End Property

    ''' <summary>
    ''' Together with MajorShift: a tick is major when its index mod 7 equals 3, i.e. ticks 3, 10,
    ''' 17 and so on up to 45, seven in all with the defaults.
    ''' </summary>
    Dim _MajorFrequency As Integer = 7
    ReadOnly Property MajorFrequency As Integer
        Get
            Return _MajorFrequency
        End Get

    End Property

    Dim _MajorShift As Integer = 3
    ReadOnly Property MajorShift As Integer
        Get
            Return _MajorShift
        End Get

    End Property


    Private Sub DrawLineAt(xCoordinate As Double, dc As Media.DrawingContext, sizeInfo As Size, brush As Pen)
        dc.DrawLine(brush, New Point(xCoordinate, 0), New Point(xCoordinate, sizeInfo.Height))
    End Sub

    Private Sub DrawMinorLineAt(xCoordinate As Double, dc As DrawingContext, sizeInfo As Size)
        DrawLineAt(xCoordinate, dc, sizeInfo, MinorPenBrush)
    End Sub

    Private Sub DrawMajorLineAt(xCoordinate As Double, dc As DrawingContext, sizeInfo As Size)
        DrawLineAt(xCoordinate, dc, sizeInfo, MajorPenBrush)
    End Sub

    Private Sub DrawLines(dc As DrawingContext, size As Size)
        If size.Height = 0 AndAlso size.Width = 0 Then Exit Sub


        ' Domain units per pixel: for a 500-pixel width, 50000/500 = 100, so the tick at 51000
        ' lands at x = 10 and the tick at Maximum at x = 500.
        Dim unitInc = (Maximum - Minimum) / size.Width

        Dim currDomain = Minimum

        Dim CurrentPos = 0

        ' The comparison includes Maximum, so the last tick sits on the right edge.
        While currDomain <= Maximum
            Dim currX = (currDomain - Minimum) / unitInc

            If CurrentPos Mod MajorFrequency = MajorShift Then
                DrawMajorLineAt(currX, dc, size)
            Else
                DrawMinorLineAt(currX, dc, size)
            End If

            currDomain += Frequency
            CurrentPos += 1
        End While


    End Sub

    Protected Overrides Sub OnRender(drawingContext As DrawingContext)
        MyBase.OnRender(drawingContext)
        DrawLines(drawingContext, RenderSize)
    End Sub

End Class

Public Class NewTabViewer
    Inherits TodoViewerBase
    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(NewTabViewer), New FrameworkPropertyMetadata(GetType(NewTabViewer)))
    End Sub



    ''' <summary>
    ''' The command parameter is ignored; executing the command only clears IsFullScreen.
    ''' </summary>
    Dim _CloseFullscreenCommand As New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Of todoService.Common.ViewModel.ViewModelBase)(AddressOf FullscreenCommandExecute)
    ReadOnly Property CloseFullscreenCommand As GalaSoft.MvvmLight.CommandWpf.RelayCommand(Of todoService.Common.ViewModel.ViewModelBase)
        Get
            Return _CloseFullscreenCommand
        End Get
    End Property

    Private Sub FullscreenCommandExecute(obj As todoService.Common.ViewModel.ViewModelBase)
        IsFullScreen = False
    End Sub


    ''' <summary>
    ''' Closing a pane while others remain selects the one before it, or the one after when it is
    ''' the first; an obj not found in OpenedViews gives index -1 and selects the first. Closing the
    ''' last remaining pane only leaves fullscreen and returns False. A Nothing obj and every
    ''' multi-pane case return True.
    ''' </summary>
    Protected Overrides Function OnClose(obj As PaneWrapper) As Task(Of Boolean)
        If obj IsNot Nothing Then
            If OpenedViews.Count > 1 Then
                Dim CurrIndex = OpenedViews.IndexOf(obj)

                If CurrIndex > 0 Then
                    SelectedView = OpenedViews(CurrIndex - 1)
                Else
                    SelectedView = OpenedViews(CurrIndex + 1)
                End If
            Else
                IsFullScreen = False
                Return Task.FromResult(False)
            End If
        End If

        Return Task.FromResult(True)
    End Function
End Class
