' Classifies how much of a child element lies inside an ancestor's render area. It maps the
' child's bounds into the ancestor's coordinates, intersects them with the ancestor's rectangle,
' and compares the sides after rounding to whole pixels.
Imports System.Windows
Imports System.Windows.Media

Module VisibilityHelper

    Public Function IsObjectVisibleInContainer(child As FrameworkElement, parent As UIElement) As ControlVisibility
        Try
            ' Figure out the transform from the child to the parent
            Dim xform As GeneralTransform = child.TransformToAncestor(parent)

            ' Transform the coordinates of the child
            Dim rect As Rect = xform.TransformBounds(New Rect(New System.Windows.Point(0, 0), New System.Windows.Point(child.ActualWidth, child.ActualHeight)))

            ' Get overlap of child rect and parent container rect
            Dim parentRect = New Rect(New Point(0, 0), parent.RenderSize)
            Dim result As Rect = Rect.Intersect(parentRect, rect)

            If result = Rect.Empty Then Return ControlVisibility.Hidden

            ' Example: a child mapped to 100x30 inside a 100x20 overlap keeps its width but loses
            ' height, giving FullWidthPartialHeight. Because of CInt rounding, a sub-pixel loss
            ' still counts as full.
            If CInt(result.Height) = CInt(rect.Height) AndAlso CInt(result.Width) = CInt(rect.Width) Then
                Return ControlVisibility.Full
            ElseIf CInt(result.Height) = CInt(rect.Height) Then
                Return ControlVisibility.FullHeightPartialWidth
            ElseIf CInt(result.Width) = CInt(rect.Width) Then
                Return ControlVisibility.FullWidthPartialHeight
            Else
                Return ControlVisibility.PartialWidthPartialHeight
            End If
        Catch e As Exception
            ' Any failure, such as TransformToAncestor throwing when parent is not an ancestor of
            ' child, is reported as Full.
            Return ControlVisibility.Full
        End Try

    End Function
End Module
