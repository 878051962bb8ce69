' Keeps at most one drop adorner and one drag-highlight adorner alive at a time. A new adorner is
' created by reflection only when the requested element differs from the one already adorned. Both
' slots are written through their properties, whose setters detach the outgoing adorner. So a Get
' call for a new element, a Remove call, or any direct assignment all retire the old adorner
' first. The two adorner classes at the end are concrete types to pass as T: one renders nothing,
' the other draws a green outline.
Imports pelnevio.Common.Logging
Imports NLog

Public Class AdornerManager
    Private Adorners As Dictionary(Of Integer, DropAdorner)
    ''' <summary>
    ''' Backing field for CurrentDropAdorner; write it through the property so the previous adorner
    ''' gets detached.
    ''' </summary>
    Private _DropAdorner As DropAdorner
    Private _DragHighlightAdorner As DropAdorner

    Private Shared ReadOnly log As LogService = New LogService(LogManager.GetCurrentClassLogger)

    Sub New()
        Adorners = New Dictionary(Of Integer, DropAdorner)
    End Sub

    ''' <summary>
    ''' When Issuing a Drag Command, create an adorner and pass it into the Drop Handler
    ''' </summary>
    Public Function GetDropAdorner(adornedElement As UIElement, T As Type) As DropAdorner
        ' Elements are matched by GetHashCode, so the cached adorner is reused whenever the hash
        ' of its AdornedElement equals this one. Otherwise T is instantiated with the element as
        ' its single constructor argument, which T must accept.
        Dim id As Integer = adornedElement.GetHashCode
        If CurrentDropAdorner Is Nothing OrElse CurrentDropAdorner.AdornedElement.GetHashCode <> id Then
            log.Trace("Creating DropAdorner")
            CurrentDropAdorner = Activator.CreateInstance(T, adornedElement)
        End If
        Return CurrentDropAdorner
    End Function

    Public Function GetDropAdorner(Of T As DropAdorner)(adornedElement As UIElement) As T
        Dim id As Integer = adornedElement.GetHashCode
        ' Unlike the Type overload, this one also recreates the adorner when the cached one is not
        ' a T, so asking for a different adorner type on the same element replaces it.
        If CurrentDropAdorner Is Nothing OrElse CurrentDropAdorner.AdornedElement.GetHashCode <> id OrElse Not TypeOf CurrentDropAdorner Is T Then
            CurrentDropAdorner = Activator.CreateInstance(GetType(T), adornedElement)
        End If
        Return CurrentDropAdorner
    End Function

    Public Sub RemoveDropAdorner()
        log.Trace("Request Removal DropAdorner")
        ' Assigning Nothing runs the setter, which detaches the current adorner.
        CurrentDropAdorner = Nothing
    End Sub

    Public Property CurrentDropAdorner As DropAdorner
        Get
            Return _DropAdorner
        End Get
        Set(value As DropAdorner)
            ' Detaching the old adorner before storing the new one keeps a single drop adorner
            ' attached at a time.
            If _DropAdorner IsNot Nothing Then
                log.Trace("Detatching DropAdorner")
                _DropAdorner.Detatch()
            End If
            _DropAdorner = value
        End Set
    End Property

    Public Function GetMouseOverAdorner(adornedElement As UIElement, T As Type) As DropAdorner
        Dim id As Integer = adornedElement.GetHashCode
        ' Same hash-code matching as GetDropAdorner, applied to the highlight slot.
        If CurrentDragHighlightAdorner Is Nothing OrElse CurrentDragHighlightAdorner.AdornedElement.GetHashCode <> id Then
            log.Trace("Creating DragAdorner")
            CurrentDragHighlightAdorner = Activator.CreateInstance(T, adornedElement)
        End If
        Return CurrentDragHighlightAdorner
    End Function

    Public Function GetDragHighlightAdorner(Of T As DropAdorner)(adornedElement As UIElement) As T
        Dim id As Integer = adornedElement.GetHashCode
        ' Reuses the cached highlight adorner for the same element without checking its type
        ' against T.
        If CurrentDragHighlightAdorner Is Nothing OrElse CurrentDragHighlightAdorner.AdornedElement.GetHashCode <> id Then
            CurrentDragHighlightAdorner = Activator.CreateInstance(GetType(T), adornedElement)
        End If
        Return CurrentDragHighlightAdorner
    End Function

    Public Sub RemoveMouseOverAdorner()
        log.Trace("Request Removal DragAdorner")
        CurrentDragHighlightAdorner = Nothing
    End Sub

    Public Property CurrentDragHighlightAdorner As DropAdorner
        Get
            Return _DragHighlightAdorner
        End Get
        Set(value As DropAdorner)
            If _DragHighlightAdorner IsNot Nothing Then
                log.Trace("Detatching DragAdorner")
                _DragHighlightAdorner.Detatch()
            End If
            _DragHighlightAdorner = value
        End Set
    End Property
End Class


Public Class DropTargetEmptyAdorner
    Inherits DropAdorner

    Sub New(adornedElement As UIElement)
        MyBase.New(adornedElement)
    End Sub

    ''' <summary>
    ''' Draws nothing, so the adorner occupies the adorner layer without any visible mark.
    ''' </summary>
    Protected Overrides Sub OnRender(ByVal drawingContext As System.Windows.Media.DrawingContext)
    End Sub
End Class

Public Class DropTargetHighlightAdorner
    Inherits OutlineAdorner

    Sub New(adornedElement As UIElement)
        MyBase.New(adornedElement)
        ' Sets the outline brush to solid green; the outline drawing itself comes from
        ' OutlineAdorner.
        Me.BorderBrush = New Media.SolidColorBrush(Media.Colors.Green)
    End Sub
End Class
