' Attaches click, highlight, drag and drop behaviour to WPF elements through attached properties,
' driven by an Interactions flag value set on each element. Changing that value rewires the
' element's mouse and drag events, so the flags decide which of the shared static handlers run for
' it. A left-button press records a DragInfo in shared static state. A move past the system drag
' distance hands that DragInfo to a drag handler and starts a WPF DoDragDrop, while drag-over and
' drop build a DropInfo and pass it to the target's IDropTarget. DoCleanup clears that state and
' the drop adorner after a release, a drop or an abandoned drag, so only one drag is tracked at a
' time.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports pelnevio.Common.Logging
Imports GalaSoft.MvvmLight.Messaging

Namespace Extensions
    ''' <summary>
    ''' Drop adorner that fills the rectangle given by the base class's GetRect with FillBrush; the
    ''' brush starts as black and can be replaced after construction.
    ''' </summary>
    Public Class FillAdorner
        Inherits DropAdorner

        Public Property FillBrush As Brush

        Public Sub New(ByVal adornedElement As UIElement)
            MyBase.New(adornedElement)
            FillBrush = Brushes.Black
        End Sub

        Protected Overrides Sub OnRender(ByVal drawingContext As DrawingContext)

            If AdornedElement IsNot Nothing Then
                ' A zero-width transparent pen adds no outline, so only the fill shows; nothing is
                ' drawn when there is no adorned element.
                drawingContext.DrawRectangle(FillBrush, New Pen(Brushes.Transparent, 0), GetRect())
            End If

        End Sub
    End Class

    ''' <summary>
    ''' Outline adorner preset to a solid green border two units thick; DragDrop_MouseEnterHandler
    ''' requests it by type from AdornerManager when an element flagged IsHighlightable is hovered.
    ''' </summary>
    Public Class DragCandidateHighlightAdorner
        Inherits OutlineAdorner

        Public Sub New(ByVal adornedElement As UIElement)
            MyBase.New(adornedElement)
            Me.BorderBrush = New SolidColorBrush(Colors.Green)
            Me.Thickness = 2
            Me.DashStyle = DashStyles.Solid
        End Sub
    End Class

    Public Class Interaction
        ''' <summary>
        ''' Sent through the MVVM Light default messenger; elements registered by
        ''' HandleGlobalInteractionPropertyChanged receive it because they subscribe to the
        ''' InteractionMessage base type with derived types included.
        ''' </summary>
        Public Class GlobalInteractionMessage
            Inherits InteractionMessage

            Public Property StopInteraction As Boolean = True
        End Class
        ''' <summary>
        ''' Abstract base for interaction messages; subscribers register for this type so that every
        ''' subclass reaches them.
        ''' </summary>
        Public MustInherit Class InteractionMessage

        End Class

        ''' <summary>
        ''' Shared logger for the class; several handlers below catch their exceptions and log them
        ''' here instead of letting them reach WPF.
        ''' </summary>
        Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

        ''' <summary>
        ''' One instance shared by every element: the enter, leave, drag-over and cleanup paths all
        ''' ask it for their adorners, so removing an adorner here affects whichever element
        ''' currently shows one.
        ''' </summary>
        Public Shared AdornerManager As New AdornerManager

        ''' <summary>
        ''' Attached IConfirmer slot with no default value; like the other accessors here, the
        ''' getter and setter throw ArgumentNullException for a Nothing element instead of returning
        ''' a default.
        ''' </summary>
        Public Shared ReadOnly ConfirmerProperty As DependencyProperty = DependencyProperty.RegisterAttached("Confirmer", GetType(pelnevio.todoService.Common.IConfirmer), GetType(Interaction), New PropertyMetadata(Nothing))
        Public Shared Function GetConfirmer(element As DependencyObject) As pelnevio.todoService.Common.IConfirmer
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If

            Return CType(element.GetValue(ConfirmerProperty), pelnevio.todoService.Common.IConfirmer)
        End Function
        Public Shared Sub SetConfirmer(element As DependencyObject, value As pelnevio.todoService.Common.IConfirmer)
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If

            element.SetValue(ConfirmerProperty, value)
        End Sub

        ''' <summary>
        ''' Shared drag state. m_DragInfo lives from a left-button press on a drag source until
        ''' DoCleanup, and the handlers read it no matter which element raised the event, so only
        ''' one drag can be in progress at a time.
        ''' </summary>
        Private Shared m_DragInfo As DragInfo
        Private Shared m_DropInfo As DropInfo

        ''' <summary>
        ''' Fallbacks used when an element has no DragHandler or DropHandler attached; the
        ''' DefaultDragHandler and DefaultDropHandler properties create them on first use.
        ''' </summary>
        Private Shared m_DefaultDragHandler As IDragSource
        Private Shared m_DefaultDropHandler As IDropTarget

        ''' <summary>
        ''' Upper bounds for the drag preview built by CreateDragAdorner. For example, a source 300
        ''' wide and 100 high gives a preview 240 wide and 100 high.
        ''' </summary>
        Const MaxAdornerWidth As Double = 240
        Const MaxAdornerHeight As Double = 480

        ''' <summary>
        ''' DropInfo reused across the successive DragOver calls of one drag; DoCleanup and each new
        ''' button press reset it to Nothing, so the next drag builds a new one.
        ''' </summary>
        Private Shared CurrentDropInfo As DropInfo = Nothing

        ''' <summary>
        ''' Flag set that drives the rest of the class: each change calls
        ''' InteractionsChangedHandler, which sets the cursor, AllowDrop and the attached event
        ''' handlers for the element.
        ''' </summary>
        Public Shared ReadOnly InteractionsProperty As DependencyProperty = DependencyProperty.RegisterAttached("Interactions", GetType(Interactions), GetType(Interaction), New PropertyMetadata(New PropertyChangedCallback(AddressOf Interaction.InteractionsChangedHandler)))
        Public Shared Function GetInteractions(element As DependencyObject) As Interactions
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If

            Return CType(element.GetValue(InteractionsProperty), Interactions)
        End Function
        Public Shared Sub SetInteractions(element As DependencyObject, value As Interactions)
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If

            element.SetValue(InteractionsProperty, value)
        End Sub

        ''' <summary>
        ''' Reads the Interactions value from element and tests one flag. Any failure, such as an
        ''' element that is not a DependencyObject, gives False rather than an exception, so the
        ''' event handlers can pass their untyped sender straight in. HasFlag returns True for any
        ''' value when flagToCheck is zero.
        ''' </summary>
        Public Shared Function CheckInteractionFlag(element As Object, flagToCheck As Interactions) As Boolean
            Try
                Dim flags As Interactions = CType((CType(element, DependencyObject)).GetValue(InteractionsProperty), Interactions)

                Return flags.HasFlag(flagToCheck)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns True as soon as any one of the given flags is set, so it is an OR test; with no
        ''' flags passed it returns False. For example, an element with only IsClickable passes a
        ''' check for IsClickable, IsDoubleClickable and IsDragSource.
        ''' </summary>
        Public Shared Function CheckInteractionFlags(element As Object, ParamArray flagsToCheck As Interactions()) As Boolean
            For Each flagToCheck In flagsToCheck
                If CheckInteractionFlag(element, flagToCheck) Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Run by DragDrop_MouseLeftButtonUpHandler when a clickable element is released without a
        ''' drag, and only if CanExecute with ClickCommandParameter returns True.
        ''' </summary>
        Public Shared ReadOnly ClickCommandProperty As DependencyProperty = DependencyProperty.RegisterAttached("ClickCommand", GetType(ICommand), GetType(Interaction), New PropertyMetadata(Nothing))
        Public Shared Function GetClickCommand(element As DependencyObject) As ICommand
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If

            Return CType(element.GetValue(ClickCommandProperty), ICommand)
        End Function

        Public Shared Sub SetClickCommand(element As DependencyObject, value As ICommand)
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If

            element.SetValue(ClickCommandProperty, value)
        End Sub

        ''' <summary>
        ''' Passed to both CanExecute and Execute of ClickCommand; it is Nothing when unset.
        ''' </summary>
        Public Shared ReadOnly ClickCommandParameterProperty As DependencyProperty = DependencyProperty.RegisterAttached("ClickCommandParameter", GetType(Object), GetType(Interaction), New PropertyMetadata(Nothing))
        Public Shared Function GetClickCommandParameter(element As DependencyObject) As Object
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If

            Return element.GetValue(ClickCommandParameterProperty)
        End Function

        Public Shared Sub SetClickCommandParameter(element As DependencyObject, value As Object)
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If

            element.SetValue(ClickCommandParameterProperty, value)
        End Sub

        Public Shared ReadOnly SourceCollectionProperty As DependencyProperty = DependencyProperty.RegisterAttached("SourceCollection", GetType(Object), GetType(Interaction), New PropertyMetadata(Nothing))
        Public Shared Function GetSourceCollection(element As DependencyObject) As Object
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If

            Return element.GetValue(SourceCollectionProperty)
        End Function

        Public Shared Sub SetSourceCollection(element As DependencyObject, value As Object)
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If

            element.SetValue(SourceCollectionProperty, value)
        End Sub


        ''' <summary>
        ''' Element treated as the visual origin of a highlight or drop adorner; when it is unset,
        ''' ResolveVisualSource and DragDrop_DragOverHandler fall back to the sender itself.
        ''' </summary>
        Public Shared ReadOnly VisualSourceProperty As DependencyProperty = DependencyProperty.RegisterAttached("VisualSource", GetType(UIElement), GetType(Interaction), New PropertyMetadata(Nothing))
        Public Shared Function GetVisualSource(element As DependencyObject) As UIElement
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If

            Return CType(element.GetValue(VisualSourceProperty), UIElement)
        End Function
        Public Shared Sub SetVisualSource(element As DependencyObject, value As UIElement)
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If

            element.SetValue(VisualSourceProperty, value)
        End Sub

        ''' <summary>
        ''' Per-element IDropTarget; GetDropHandler(UIElement) substitutes the shared default when
        ''' this is unset.
        ''' </summary>
        Public Shared ReadOnly DropHandlerProperty As DependencyProperty = DependencyProperty.RegisterAttached("DropHandler", GetType(IDropTarget), GetType(Interaction), New PropertyMetadata(Nothing))
        Public Shared Function GetDropHandler(element As DependencyObject) As IDropTarget
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If

            Return CType(element.GetValue(DropHandlerProperty), IDropTarget)
        End Function
        Public Shared Sub SetDropHandler(element As DependencyObject, value As IDropTarget)
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If

            element.SetValue(DropHandlerProperty, value)
        End Sub

        ''' <summary>
        ''' Per-element IDragSource used when a drag starts; DragDrop_MouseMoveHandler falls back to
        ''' DefaultDragHandler when this is Nothing.
        ''' </summary>
        Public Shared ReadOnly DragHandlerProperty As DependencyProperty = DependencyProperty.RegisterAttached("DragHandler", GetType(IDragSource), GetType(Interaction), New PropertyMetadata(Nothing))
        Public Shared Function GetDragHandler(element As DependencyObject) As IDragSource
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If

            Return CType(element.GetValue(DragHandlerProperty), IDragSource)
        End Function
        Public Shared Sub SetDragHandler(element As DependencyObject, value As IDragSource)
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If

            element.SetValue(DragHandlerProperty, value)
        End Sub

        ''' <summary>
        ''' Boolean that subscribes or unsubscribes the element to InteractionMessage traffic on the
        ''' messenger; it has an effect only on elements that implement IInteractionHandler.
        ''' </summary>
        Public Shared ReadOnly HandleGlobalInteractionProperty As DependencyProperty = DependencyProperty.RegisterAttached("HandleGlobalInteraction", GetType(Boolean), GetType(Interaction), New PropertyMetadata(New PropertyChangedCallback(AddressOf HandleGlobalInteractionPropertyChanged)))
        Public Shared Function GetHandleGlobalInteraction(element As DependencyObject) As Boolean
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If

            Return CType(element.GetValue(HandleGlobalInteractionProperty), Boolean)
        End Function
        Public Shared Sub SetHandleGlobalInteraction(element As DependencyObject, value As Boolean)
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If

            element.SetValue(HandleGlobalInteractionProperty, value)
        End Sub

        Private Shared Sub HandleGlobalInteractionPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim Handler = TryCast(d, IInteractionHandler)
            If Handler IsNot Nothing Then
                ' Passing True makes the handler also receive subclasses such as
                ' GlobalInteractionMessage. False for keepTargetAlive leaves the recipient weakly
                ' referenced. Any earlier registration is removed, and a new one is made only when
                ' the new value is True, for elements that implement IInteractionHandler.
                Messenger.Default.Unregister(Of InteractionMessage)(Handler)
                If CBool(e.NewValue) Then
                    Messenger.Default.Register(Of InteractionMessage)(Handler, True, AddressOf Handler.RecieveMessage, False)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Detaches all nine handlers that SetHandlers may attach. RemoveHandler for a delegate
        ''' that was never added does nothing, so this can run before every rewire without tracking
        ''' which handlers were present, and repeated flag changes do not stack duplicate handlers.
        ''' </summary>
        Private Shared Sub RemoveHandlers(source As UIElement)
            RemoveHandler source.PreviewMouseLeftButtonDown, AddressOf DragDrop_MouseLeftButtonDownHandler
            RemoveHandler source.PreviewMouseLeftButtonUp, AddressOf DragDrop_MouseLeftButtonUpHandler
            RemoveHandler source.MouseEnter, AddressOf DragDrop_MouseEnterHandler
            RemoveHandler source.MouseLeave, AddressOf DragDrop_MouseLeaveHandler
            RemoveHandler source.PreviewMouseMove, AddressOf DragDrop_MouseMoveHandler
            RemoveHandler source.PreviewDragEnter, AddressOf DragDrop_DragEnterHandler
            RemoveHandler source.PreviewDragLeave, AddressOf DragDrop_DragLeaveHandler
            RemoveHandler source.DragOver, AddressOf DragDrop_DragOverHandler
            RemoveHandler source.Drop, AddressOf DragDrop_DropHandler
        End Sub

        ''' <summary>
        ''' Attaches only the handlers the flags need: button down and up for click, double-click or
        ''' drag; enter and leave for highlight or drag; preview move for drag; and the four drag
        ''' events for drop targets. For example, IsDropTarget alone attaches just the drag enter,
        ''' leave, over and drop handlers. The flags are read from flagsSource, which the one caller
        ''' sets to the same element.
        ''' </summary>
        Private Shared Sub SetHandlers(source As UIElement, flagsSource As DependencyObject)
            If CheckInteractionFlags(flagsSource, Interactions.IsClickable, Interactions.IsDoubleClickable, Interactions.IsDragSource) Then
                AddHandler source.PreviewMouseLeftButtonDown, AddressOf DragDrop_MouseLeftButtonDownHandler
                AddHandler source.PreviewMouseLeftButtonUp, AddressOf DragDrop_MouseLeftButtonUpHandler
            End If
            If CheckInteractionFlags(flagsSource, Interactions.IsHighlightable, Interactions.IsDragSource) Then
                AddHandler source.MouseEnter, AddressOf DragDrop_MouseEnterHandler
                AddHandler source.MouseLeave, AddressOf DragDrop_MouseLeaveHandler
            End If

            If CheckInteractionFlags(flagsSource, Interactions.IsDragSource) Then
                AddHandler source.PreviewMouseMove, AddressOf DragDrop_MouseMoveHandler

            End If
            If CheckInteractionFlags(flagsSource, Interactions.IsDropTarget) Then
                AddHandler source.PreviewDragEnter, AddressOf DragDrop_DragEnterHandler
                AddHandler source.PreviewDragLeave, AddressOf DragDrop_DragLeaveHandler
                AddHandler source.DragOver, AddressOf DragDrop_DragOverHandler
                AddHandler source.Drop, AddressOf DragDrop_DropHandler
            End If
        End Sub

        ''' <summary>
        ''' Runs whenever Interactions changes on an element; senders that are not UIElements are
        ''' ignored. All handlers are removed before SetHandlers reads the new flags, so switching
        ''' an element from drag source to drop target leaves no stale mouse handlers.
        ''' </summary>
        Public Shared Sub InteractionsChangedHandler(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Try
                Dim Source As UIElement = TryCast(sender, UIElement)
                If Source Is Nothing Then
                    Return
                End If

                ' Holds e.NewValue, the flags just assigned, so AllowDrop below follows the
                ' current setting.
                Dim OldFlags As Interactions = CType(e.NewValue, Interactions)

                Try
                    ' The hand cursor marks elements that react to a press. The cast fails for a
                    ' UIElement that is not a FrameworkElement; that failure is logged and does
                    ' not stop the handler wiring below.
                    If CheckInteractionFlags(sender, Interactions.IsClickable, Interactions.IsDragSource, Interactions.IsDoubleClickable) Then
                        CType(Source, FrameworkElement).Cursor = Cursors.Hand
                    Else
                        CType(Source, FrameworkElement).Cursor = Cursors.Arrow
                    End If
                Catch ex As Exception
                    log.Error(ex, "Cursor could not be set")
                End Try

                ' WPF raises drag events on an element only while AllowDrop is True, so the drop
                ' handlers attached below depend on this line.
                Source.AllowDrop = OldFlags.HasFlag(Interactions.IsDropTarget)

                RemoveHandlers(Source)
                SetHandlers(Source, Source)
            Catch ex As Exception
                log.Error(ex, "Error in User Interaction Module")

            End Try
        End Sub

        ''' <summary>
        ''' Object copied into CurrentDropInfo.Target on each drag-over, so the drop handler knows
        ''' what it is dropping onto.
        ''' </summary>
        Public Shared ReadOnly DropTargetObjectProperty As DependencyProperty = DependencyProperty.RegisterAttached("DropTargetObject", GetType(Object), GetType(Interaction), New PropertyMetadata(Nothing))
        Public Shared Function GetDropTargetObject(element As DependencyObject) As Object
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If

            Return element.GetValue(DropTargetObjectProperty)
        End Function

        Public Shared Sub SetDropTargetObject(element As DependencyObject, value As Object)
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If

            element.SetValue(DropTargetObjectProperty, value)
        End Sub

        Public Shared ReadOnly DragDataProperty As DependencyProperty = DependencyProperty.RegisterAttached("DragData", GetType(Object), GetType(Interaction), New PropertyMetadata(Nothing))
        Public Shared Function GetDragData(element As DependencyObject) As Object
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If

            Return element.GetValue(DragDataProperty)
        End Function

        Public Shared Sub SetDragData(element As DependencyObject, value As Object)
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If

            element.SetValue(DragDataProperty, value)
        End Sub

        Public Shared ReadOnly ExternalDataProperty As DependencyProperty = DependencyProperty.RegisterAttached("ExternalData", GetType(Object), GetType(Interaction), New PropertyMetadata(Nothing))
        Public Shared Function GetExternalData(element As DependencyObject) As Object
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If

            Return element.GetValue(ExternalDataProperty)
        End Function

        Public Shared Sub SetExternalData(element As DependencyObject, value As Object)
            If element Is Nothing Then
                Throw New ArgumentNullException("element")
            End If

            element.SetValue(ExternalDataProperty, value)
        End Sub

        ''' <summary>
        ''' Starts tracking a possible drag. Presses on elements without IsDragSource keep no state,
        ''' so their later moves return early. A new DragInfo replaces any left from an earlier
        ''' press, and the stale drop info is cleared.
        ''' </summary>
        Public Shared Sub DragDrop_MouseLeftButtonDownHandler(sender As Object, e As MouseButtonEventArgs)
            If Not CheckInteractionFlag(sender, Interactions.IsDragSource) Then
                Return
            End If

            m_DragInfo = New DragInfo(sender, e)
            CurrentDropInfo = Nothing

            Try
                ' Position relative to the pressed element, later used as the drag preview's
                ' Offset; if it cannot be read, the failure is ignored and the press is still
                ' tracked.
                m_DragInfo.FistContactPosition = Mouse.GetPosition(CType(sender, IInputElement))
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Fires the click on release unless a drag is under way, then always clears the drag
        ''' state. A move below the drag distance sets Dragging back to False, so a press with a
        ''' small wobble still counts as a click.
        ''' </summary>
        Public Shared Sub DragDrop_MouseLeftButtonUpHandler(sender As Object, e As MouseButtonEventArgs)
            Try
                If CheckInteractionFlag(sender, Interactions.IsClickable) Then
                    If m_DragInfo IsNot Nothing AndAlso m_DragInfo.Dragging Then
                        'do nothing
                    Else
                        ' With no command attached, the release only cleans up.
                        If CType(sender, DependencyObject).GetValue(ClickCommandProperty) IsNot Nothing Then
                            Dim cmd As ICommand = CType(CType(sender, DependencyObject).GetValue(ClickCommandProperty), ICommand)
                            Dim param As Object = CType(sender, DependencyObject).GetValue(ClickCommandParameterProperty)
                            If cmd.CanExecute(param) Then cmd.Execute(param)
                            cmd = Nothing
                        End If
                    End If
                End If

                'do cleanup
                DoCleanup()

            Catch ex As Exception
                log.Error(ex, "error while CheckingInteractionFlag")
            End Try
        End Sub

        ''' <summary>
        ''' Decides when a press becomes a drag. Without a recorded press nothing happens, and a
        ''' move with the left button already up discards the press. Once the pointer has moved at
        ''' least the system minimum drag distance on either axis, the drag handler fills
        ''' m_DragInfo.
        ''' </summary>
        Public Shared Sub DragDrop_MouseMoveHandler(sender As Object, e As MouseEventArgs)
            If m_DragInfo Is Nothing Then
                Return
            End If

            If e.LeftButton <> MouseButtonState.Pressed Then
                DoCleanup()
                Return
            End If

            Dim start As Point = m_DragInfo.DragStartPosition
            Dim [end] As Point = e.GetPosition(Nothing)

            ' Either axis alone is enough. For example, with a minimum of 4 on each axis, a press
            ' at (10,10) and a move to (13,15) passes on Y even though X moved only 3.
            If (Math.Abs(([end].X - start.X)) >= SystemParameters.MinimumHorizontalDragDistance) OrElse (Math.Abs(([end].Y - start.Y)) >= SystemParameters.MinimumVerticalDragDistance) Then
                m_DragInfo.Dragging = True

                ' The handler attached to the drag's visual source decides what is dragged; when
                ' none is attached, the shared default handler is used.
                Dim handler As IDragSource = GetDragHandler(m_DragInfo.VisualSource)

                If handler IsNot Nothing Then
                    handler.StartDrag(m_DragInfo)
                Else
                    DefaultDragHandler.StartDrag(m_DragInfo)
                End If

                ' If the handler leaves Data as Nothing, no drag operation starts and the state
                ' stays, so the next move past the threshold calls StartDrag again.
                If m_DragInfo.Data IsNot Nothing Then
                    Dim obj As New DataObject(m_DragInfo.ExternalDataFormat, m_DragInfo.ExternalData)

                    ' DoDragDrop does not return until the drop completes or is cancelled, and the
                    ' drag-over and drop handlers run in the meantime; DoCleanup afterwards clears
                    ' whatever they left.
                    System.Windows.DragDrop.DoDragDrop(m_DragInfo.VisualSource, obj, m_DragInfo.Effects)

                    DoCleanup()
                End If
            Else
                m_DragInfo.Dragging = False
            End If
        End Sub

        'Resolves the visual source of the mouse event. 
        'In case of a list box, for example, this will return the item container, rather 
        'than the list box. 
        Private Shared Function ResolveVisualSource(sender As UIElement) As UIElement
            ' Any failure, for example a Nothing sender that makes GetVisualSource throw, returns
            ' Nothing; the enter and leave handlers treat that as nothing to do.
            Try
                Dim visualSource As UIElement = GetVisualSource(sender)
                If visualSource Is Nothing Then
                    Return sender
                Else
                    Return visualSource
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Shows the highlight outline on the resolved visual source of IsHighlightable elements.
        ''' Elements wired only as drag sources also get this handler but fail the flag test.
        ''' Exceptions, such as a Nothing source, are swallowed so that hovering does not throw.
        ''' </summary>
        Private Shared Sub DragDrop_MouseEnterHandler(sender As Object, e As MouseEventArgs)
            Try
                If CheckInteractionFlag(sender, Interactions.IsHighlightable) Then
                    AdornerManager.GetMouseOverAdorner(ResolveVisualSource(CType(sender, UIElement)), GetType(DragCandidateHighlightAdorner)).InvalidateVisual()
                End If

            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Removes the current mouse-over adorner whichever element it belongs to; the resolved
        ''' source is used only to stop early when resolution fails.
        ''' </summary>
        Private Shared Sub DragDrop_MouseLeaveHandler(sender As Object, e As MouseEventArgs)
            Try
                Dim source As UIElement = ResolveVisualSource(CType(sender, UIElement))
                If source Is Nothing Then Return
                AdornerManager.RemoveMouseOverAdorner()
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' UIElement overload that does not check Target for Nothing; TryCast yields Nothing when
        ''' no handler is attached, leaving the fallback to the caller.
        ''' </summary>
        Public Shared Function GetDragHandler(Target As UIElement) As IDragSource
            Return TryCast(Target.GetValue(DragHandlerProperty), IDragSource)
        End Function

        ''' <summary>
        ''' Unlike GetDragHandler, this overload substitutes the shared default, which the
        ''' DefaultDropHandler property always creates, so callers get a handler even for elements
        ''' without one.
        ''' </summary>
        Public Shared Function GetDropHandler(Target As UIElement) As IDropTarget
            Dim drophandler As IDropTarget = TryCast(Target.GetValue(DropHandlerProperty), IDropTarget)

            If drophandler Is Nothing Then
                drophandler = DefaultDropHandler
            End If
            Return drophandler
        End Function

        ''' <summary>
        ''' Entering a target is handled as a first drag-over, so effects and adorners appear at
        ''' once rather than on the next move.
        ''' </summary>
        Public Shared Sub DragDrop_DragEnterHandler(sender As Object, e As DragEventArgs)
            DragDrop_DragOverHandler(sender, e)
        End Sub

        ''' <summary>
        ''' Clears the drag preview so that DragOver builds a new one on the next target, and
        ''' removes the drop adorner. Because GetDropHandler falls back to the default, the removal
        ''' happens for any UIElement sender.
        ''' </summary>
        Public Shared Sub DragDrop_DragLeaveHandler(sender As Object, e As DragEventArgs)
            If m_DragInfo IsNot Nothing Then
                m_DragInfo.DragAdorner = Nothing
            End If

            If GetDropHandler(TryCast(sender, UIElement)) IsNot Nothing Then
                AdornerManager.RemoveDropAdorner()
            End If
        End Sub

        ''' <summary>
        ''' Central drag feedback step. The first call of a drag creates CurrentDropInfo: it is
        ''' linked to m_DragInfo for drags started here, or uses the string format for drags from
        ''' elsewhere. Later calls reuse it and update only its Target. The drop handler sets
        ''' Effects, which decide whether a drop adorner appears and are copied to e.Effects.
        ''' </summary>
        Public Shared Sub DragDrop_DragOverHandler(sender As Object, e As DragEventArgs)

            If CurrentDropInfo Is Nothing Then
                If m_DragInfo IsNot Nothing Then
                    CurrentDropInfo = New DropInfo(sender, e, m_DragInfo, m_DragInfo.ExternalDataFormat)
                Else
                    CurrentDropInfo = New DropInfo(sender, e, DataFormats.StringFormat)
                End If
            End If

            CurrentDropInfo.Target = GetDropTargetObject(TryCast(sender, UIElement))

            Dim handler As IDropTarget = GetDropHandler(TryCast(sender, UIElement))
            handler.DragOver(CurrentDropInfo)


            ' The preview is built here rather than at drag start because it needs a DropInfo.
            ' DragLeave clears it, so it is rebuilt on every target entered.
            If m_DragInfo IsNot Nothing AndAlso m_DragInfo.DragAdorner Is Nothing Then
                CreateDragAdorner(CurrentDropInfo)
            End If

            If m_DragInfo IsNot Nothing AndAlso m_DragInfo.DragAdorner IsNot Nothing Then
                ' The pointer position is taken relative to the adorned element, and the adorner
                ' is redrawn on each move so the preview follows the pointer.
                m_DragInfo.DragAdorner.MousePosition = e.GetPosition(m_DragInfo.DragAdorner.AdornedElement)
                m_DragInfo.DragAdorner.InvalidateVisual()
            End If

            ' A drop adorner appears only when the handler allows some effect. It goes on the
            ' VisualSource attached to the sender when one is set, otherwise on the sender; a
            ' failing cast falls back to the sender in the same way.
            If CurrentDropInfo IsNot Nothing AndAlso CurrentDropInfo.Effects <> DragDropEffects.None Then
                Dim Source As UIElement
                Try
                    Source = CType(CType(sender, DependencyObject).GetValue(VisualSourceProperty), UIElement)
                Catch ex As Exception
                    Source = TryCast(sender, UIElement)
                End Try
                If Source Is Nothing Then
                    Source = TryCast(sender, UIElement)
                End If
                AdornerManager.GetDropAdorner(Source, handler.DropAdornerType).InvalidateVisual()

            End If

            log.Debug("Akualisiere Effekt: {0}", Function() New Object() {CurrentDropInfo.Effects})

            e.Effects = CurrentDropInfo.Effects
            ' Marking the event handled stops it routing further, so an enclosing element's
            ' DragOver handler does not override these effects.
            e.Handled = True
        End Sub

        ''' <summary>
        ''' Builds a fresh DropInfo instead of reusing CurrentDropInfo, in the same two ways as
        ''' DragOver, so data dragged from elsewhere is read in the string format. After the
        ''' handler's Drop runs, DoCleanup clears all drag state.
        ''' </summary>
        Public Shared Sub DragDrop_DropHandler(sender As Object, e As DragEventArgs)
            Dim dropInfo As DropInfo
            If m_DragInfo Is Nothing Then
                dropInfo = New DropInfo(sender, e, DataFormats.StringFormat)
            Else
                dropInfo = New DropInfo(sender, e, m_DragInfo, m_DragInfo.ExternalDataFormat)
            End If

            Dim handler As IDropTarget = GetDropHandler(TryCast(sender, UIElement))
            If handler IsNot Nothing Then
                handler.Drop(dropInfo)
            End If

            DoCleanup()

            e.Handled = True
        End Sub

        ''' <summary>
        ''' Ends the current interaction: it removes the drop adorner, releases the drag preview and
        ''' forgets both shared infos. It runs on button release, after a drop, after DoDragDrop
        ''' returns, and when a move finds the button released, so each way out of a drag ends here.
        ''' </summary>
        Public Shared Sub DoCleanup()
            AdornerManager.RemoveDropAdorner()

            If m_DragInfo IsNot Nothing Then
                m_DragInfo.DragAdorner = Nothing

                m_DragInfo = Nothing
            End If

            CurrentDropInfo = Nothing
        End Sub

        ''' <summary>
        ''' Created on first use and kept for the rest of the process; assigning the setter replaces
        ''' the fallback for every element without its own DragHandler.
        ''' </summary>
        Private Shared Property DefaultDragHandler As IDragSource
            Get

                If m_DefaultDragHandler Is Nothing Then
                    m_DefaultDragHandler = New DefaultDragHandler()
                End If

                Return m_DefaultDragHandler
            End Get
            Set
                m_DefaultDragHandler = Value
            End Set
        End Property

        Private Shared Property DefaultDropHandler As IDropTarget
            Get

                If m_DefaultDropHandler Is Nothing Then
                    m_DefaultDropHandler = New DefaultDropHandler()
                End If

                Return m_DefaultDropHandler
            End Get
            Set
                m_DefaultDropHandler = Value
            End Set
        End Property

        ''' <summary>
        ''' Builds the drag preview from a VisualBrush snapshot of the drag's visual source, sized
        ''' to the source but capped at 240 by 480, plus an optional 16 by 16 indicator icon. The
        ''' preview goes into the root adorner layer with hit testing off, so it does not catch the
        ''' drag events meant for the elements beneath it. For example, a 500 by 200 source yields a
        ''' 240 by 200 preview; if the source is not a FrameworkElement, the full caps are used.
        ''' </summary>
        Private Shared Sub CreateDragAdorner(dropInfo As DropInfo)
            'define the max width and height for the drag adorner
            Dim MaxWidth As Double = MaxAdornerWidth
            Dim MaxHeight As Double = MaxAdornerHeight

            Try
                MaxHeight = CType(dropInfo.DragInfo.VisualSource, FrameworkElement).ActualHeight

                MaxHeight = Math.Min(MaxHeight, Interaction.MaxAdornerHeight)

                MaxWidth = CType(dropInfo.DragInfo.VisualSource, FrameworkElement).ActualWidth
                MaxWidth = Math.Min(MaxWidth, Interaction.MaxAdornerWidth)
            Catch ex As Exception
                MaxHeight = Interaction.MaxAdornerHeight
                MaxWidth = Interaction.MaxAdornerWidth

            End Try

            'create the container for the adorner content
            Dim containerGrid As New Grid()

            'create the visual content and add to container
            Dim contentGrid As New Border() With {
             .Background = New VisualBrush() With {
               .Visual = CType(dropInfo.DragInfo.VisualSource, Visual),
               .Stretch = Stretch.None,
               .AlignmentX = AlignmentX.Left,
               .AlignmentY = AlignmentY.Top
             },
             .OpacityMask = CType(Functions.CommonResources.Item("LinearTransparency"), Brush),
             .Width = MaxWidth,
             .Height = MaxHeight,
             .MaxWidth = Interaction.MaxAdornerWidth,
             .MaxHeight = Interaction.MaxAdornerHeight
           }

            ' The border paints the source at its natural size from its top-left corner, cropped
            ' rather than scaled, and masks it with the shared LinearTransparency brush.
            containerGrid.Children.Add(contentGrid)

            'create the indicator icon and add to container
            If dropInfo.IndicatorIcon <> "" Then
                ' The negative left and top margins shift the icon 8 units up and to the left, so
                ' it overlaps the preview's top-left corner.
                Dim _icon As New Image() With {
              .Height = 16,
              .Width = 16,
              .HorizontalAlignment = HorizontalAlignment.Left,
              .Margin = New Thickness(-8, -8, 8, 8)
            }
                _icon.BeginInit()
                _icon.Source = Functions.StringToImageSource(dropInfo.IndicatorIcon)
                _icon.EndInit()
                containerGrid.Children.Add(_icon)
            End If

            'create the new drag adorner
            m_DragInfo.DragAdorner = New DragAdorner(Functions.FindRootAdornerLayer(dropInfo.DragInfo.VisualSource), containerGrid) With {
           .IsHitTestVisible = False,
           .Offset = dropInfo.DragInfo.FistContactPosition
         }
        End Sub
    End Class
End Namespace
