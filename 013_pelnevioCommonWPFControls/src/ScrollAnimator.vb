' Keeps a ScrollViewer's horizontal offset and its HorizontalTarget property in sync both ways.
' Setting Subscribed to true hooks ScrollChanged. A change to HorizontalTarget scrolls the viewer
' to that offset, and a user scroll writes the new offset back into HorizontalTarget. A shared
' ScrollMode flag, together with equality checks, keeps each side from echoing the other.
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' This ScrollAnimator is attached to ScrollViewers and provides the option of having the HorizontalOffset animated, as opposed to jerking around. 
''' </summary>
Public Class ScrollAnimator

    ''' <summary>
    ''' Default 0.0. Changes go to OnHorizontalTargetChanged.
    ''' </summary>
    Public Shared ReadOnly HorizontalTargetProperty As DependencyProperty =
        DependencyProperty.RegisterAttached(
                                            "HorizontalTarget", GetType(Double), GetType(ScrollAnimator),
                                             New PropertyMetadata(0.0, AddressOf OnHorizontalTargetChanged))
    ''' <summary>
    ''' Turning this on or off adds or removes the ScrollChanged hook. Property callbacks run only
    ''' on an actual change, so setting true twice hooks once.
    ''' </summary>
    Public Shared ReadOnly SubscribedProperty As DependencyProperty =
        DependencyProperty.RegisterAttached(
                                            "Subscribed",
                                             GetType(Boolean),
                                             GetType(ScrollAnimator), New PropertyMetadata(False, AddressOf SubscribedChanged))
    Private Shared ReadOnly log As Logging.LogService = New Logging.LogService(NLog.LogManager.GetCurrentClassLogger)


    Public Shared Function GetHorizontalTarget(element As DependencyObject) As Double
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If
        Return CType(element.GetValue(HorizontalTargetProperty), Double)
    End Function

    Public Shared Sub SetHorizontalTarget(element As DependencyObject, value As Double)
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(HorizontalTargetProperty, value)
    End Sub

    Public Shared Function GetSubscribed(element As DependencyObject) As Boolean
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If
        Return CType(element.GetValue(SubscribedProperty), Boolean)
    End Function

    Public Shared Sub SetSubscribed(element As DependencyObject, value As Boolean)
        If (element Is Nothing) Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(SubscribedProperty, value)
    End Sub

    ''' <summary>
    ''' Elements that are not ScrollViewers are ignored. RemoveHandler with a new delegate works
    ''' because delegates to the same shared method compare equal.
    ''' </summary>
    Private Shared Sub SubscribedChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim s As ScrollViewer = TryCast(d, ScrollViewer)
        If s IsNot Nothing Then
            If CBool(e.NewValue) Then
                log.Debug("Hooking up Scroller")
                AddHandler s.ScrollChanged, New ScrollChangedEventHandler(AddressOf WatchScroller)
            Else
                RemoveHandler s.ScrollChanged, New ScrollChangedEventHandler(AddressOf WatchScroller)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shared, so one flag guards every subscribed ScrollViewer on the UI thread.
    ''' </summary>
    Private Shared ScrollMode As ScrollModes

    ''' <summary>
    ''' Returns when the change came from WatchScroller, which avoids scrolling back to where the
    ''' user already is.
    ''' </summary>
    Private Shared Sub OnHorizontalTargetChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If ScrollMode = ScrollModes.UserScrolling Then Return
        Dim s As ScrollViewer = TryCast(d, ScrollViewer)
        If (s Is Nothing) OrElse (s.HorizontalOffset = CDbl(e.NewValue)) Then Return
        log.Trace("HorizontalTarget changed from {1} to {0}", Function() New Object() {e.NewValue, e.OldValue})

        ' While the flag is AutoScrolling, any ScrollChanged it raises is ignored by
        ' WatchScroller. It is reset straight after the call.
        ScrollMode = ScrollModes.AutoScrolling
        s.ScrollToHorizontalOffset(CDbl(e.NewValue))
        ScrollMode = ScrollModes.NotScrolling
    End Sub

    ''' <summary>
    ''' Returns for the viewer's own scrolls, and when the target already equals the offset, which
    ''' ends a round trip.
    ''' </summary>
    Private Shared Sub WatchScroller(sender As Object, e As ScrollChangedEventArgs)
        If ScrollMode = ScrollModes.AutoScrolling Then Return
        Dim sv As ScrollViewer = TryCast(sender, ScrollViewer)
        If (sv Is Nothing) OrElse (GetHorizontalTarget(sv) = e.HorizontalOffset) Then Return
        log.Trace("Scrollchanged with HorizontalOffset {0}", Function() New Object() {e.HorizontalOffset})

        ScrollMode = ScrollModes.UserScrolling
        ' SetCurrentValue keeps any binding on HorizontalTarget, where SetValue would replace it.
        ' Example: the user drags to 120 while the target is 0, so the target becomes 120 and
        ' OnHorizontalTargetChanged returns because of UserScrolling.
        sv.SetCurrentValue(HorizontalTargetProperty, e.HorizontalOffset)
        ScrollMode = ScrollModes.NotScrolling
    End Sub

    Private Enum ScrollModes
        NotScrolling
        UserScrolling
        AutoScrolling
    End Enum

End Class
