' Shows opened panes side by side in a horizontally scrolling template and scrolls smoothly to
' whichever pane becomes the selected view. OnApplyTemplate fetches the scroll viewer and the
' items control by name. ScrollToItem measures the pane containers ahead of the target, and
' SmoothScrollTo animates the offset. Closing marks the pane as not opened and waits briefly
' before returning the base class's approval.
Imports GalaSoft.MvvmLight.CommandWpf
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Public Class MaterialPaneViewer
    Inherits TodoViewerBase

    Private Shared ReadOnly log As New Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger())
    Private MyScrollViewer As ScrollViewer
    Private MyPaneContainer As ItemsControl
    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(MaterialPaneViewer), New FrameworkPropertyMetadata(GetType(MaterialPaneViewer)))
    End Sub

    ''' <summary>
    ''' Both fields stay Nothing if the template lacks these named parts. ScrollToItem then fails
    ''' into its logged warning.
    ''' </summary>
    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        MyScrollViewer = Me.GetTemplateChild("_ScrollViewer")
        MyPaneContainer = Me.GetTemplateChild("_PaneContainer")
    End Sub

    Protected Overrides Sub OnSelectedViewChanged(item As PaneWrapper)
        ScrollToItem(item)

    End Sub

    ''' <summary>
    ''' Clamps the target to the largest reachable offset. The duration is the distance at 2000 px
    ''' per second, bounded to 0.3–1.0 s: 1216 px takes 0.608 s, 200 px is raised to 0.3 s, and 3000
    ''' px is capped at 1 s.
    ''' </summary>
    Private Sub SmoothScrollTo(horizontalOffset As Double)
        horizontalOffset = Math.Min(horizontalOffset, MyScrollViewer.ExtentWidth - MyScrollViewer.ViewportWidth)

        Dim animationSpeed As Double = 2000.0
        Dim scrollDuration As Double = Math.Abs(horizontalOffset - MyScrollViewer.HorizontalOffset) / animationSpeed
        Dim boundedSeconds As Double = Math.Min(Math.Max(0.3, scrollDuration), 1.0)

        Dim scrollStoryboard = New Storyboard()

        Dim verticalAnimation = New DoubleAnimation() With {
                                                           .To = horizontalOffset,
                                                           .Duration = TimeSpan.FromSeconds(boundedSeconds),
                                                           .EasingFunction = New CircleEase() With {.EasingMode = EasingMode.EaseOut}
                                                           }
        Storyboard.SetTarget(verticalAnimation, MyScrollViewer)
        Storyboard.SetTargetProperty(verticalAnimation, New PropertyPath(ScrollAnimator.HorizontalTargetProperty))

        scrollStoryboard.Children.Add(verticalAnimation)
        scrollStoryboard.Begin()
    End Sub

    ''' <summary>
    ''' The target offset is the sum of ActualWidth plus right margin for each pane listed before
    ''' the item in OpenedViews; two 600 px panes with 8 px right margins give 1216. A missing
    ''' container throws inside the loop, which is logged as a warning and leaves IsOpened
    ''' unchanged.
    ''' </summary>
    Public Sub ScrollToItem(item As PaneWrapper)
        Try
            log.Debug("Smooth scrolling to {0}", Function()
                                                      Return {item.ID}
                                                  End Function)
            Dim _scrollPos As Double = 0

            For Each vi In OpenedViews
                If vi.ID = item.ID Then Exit For
                Dim _container As ContentPresenter = GetContainer(vi)
                _scrollPos += _container.ActualWidth + _container.Margin.Right
            Next
            SmoothScrollTo(_scrollPos)
            item.IsOpened = True

        Catch ex As Exception
            log.Warn(ex, "Error while Smooth Scrolling", Nothing)
        End Try



    End Sub

    Private Function GetContainer(item As PaneWrapper) As ContentPresenter
        Try
            Return CType(MyPaneContainer.ItemContainerGenerator.ContainerFromItem(item), ContentPresenter)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Only when the base class allows the close is the pane marked not opened, and the True result
    ''' then waits 400 ms before it is returned.
    ''' </summary>
    Protected Overrides Async Function OnClose(obj As PaneWrapper) As Task(Of Boolean)
        Dim _canClose = Await MyBase.OnClose(obj)
        If _canClose Then
            obj.IsOpened = False
            Await Task.Delay(400)
            Return True
        End If
        Return False
    End Function


End Class
