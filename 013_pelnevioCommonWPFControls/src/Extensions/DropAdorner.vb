' Base for adorners drawn over a drop target. Constructing one adds it to the element's adorner
' layer, if there is one, and Detatch removes it again. It is invisible to hit testing, so it
' never takes the mouse events meant for the element underneath.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media

Namespace Extensions


Public MustInherit Class DropAdorner
    Inherits Adorner

    Public Property DropInfo As DropInfo
    Private m_AdornerLayer As AdornerLayer
    ''' <summary>
    ''' Translating (0,0) from the element to itself leaves it (0,0). The size comes from the
    ''' descendant bounds, which ActualWidth and ActualHeight replace for any FrameworkElement.
    ''' </summary>
    Protected Friend Function GetRect() As Rect
        Dim r As New Rect(AdornedElement.TranslatePoint(New Point(0, 0), AdornedElement), VisualTreeHelper.GetDescendantBounds(AdornedElement).Size)
        Dim f As FrameworkElement = TryCast(AdornedElement, FrameworkElement)
        If f IsNot Nothing Then
            r.Height = f.ActualHeight
            r.Width = f.ActualWidth
        End If
        Return r
    End Function
    Public Sub New(ByVal adornedElement As UIElement)
        MyBase.New(adornedElement)

        m_AdornerLayer = AdornerLayer.GetAdornerLayer(adornedElement)
        If m_AdornerLayer IsNot Nothing Then
            m_AdornerLayer.Add(Me)
        End If
        IsHitTestVisible = False
    End Sub

    Public Sub Detatch()
        Debug.Assert(m_AdornerLayer IsNot Nothing, "m_AdornerLayer is null")
        If m_AdornerLayer IsNot Nothing Then
            m_AdornerLayer.Remove(Me)
        End If
    End Sub

End Class
End Namespace
