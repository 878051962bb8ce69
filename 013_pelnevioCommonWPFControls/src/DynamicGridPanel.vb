' A VisualHostPanelBase that shows its children in a DynamicGrid. Each child gets the next Segment
' number, and after every add or remove the grid's RowCount is set to the hosted count, so
' children stack in rows with splitters between them.
Imports DrWPF.Windows.Controls

Public Class DynamicGridPanel
    Inherits VisualHostPanelBase


    Private ReadOnly Property Grid As DynamicGrid
        Get
            Return VisualHost
        End Get
    End Property

    Protected Overrides Function GetVisualHost() As System.Windows.Controls.Panel
        Dim ret As New DynamicGrid

        ret.BindAttachedProperties(Me, DynamicGrid.GridSplitterStyleProperty, DynamicGrid.MinSpaceProperty)

        Return ret
    End Function

    ''' <summary>
    ''' The base calls this before recording the child in Elements, so Elements.Count is the child's
    ''' zero-based position: the first child gets segment 0.
    ''' </summary>
    Protected Overrides Function GetVisualFromChild(child As System.Windows.UIElement) As System.Windows.UIElement
        child.SetCurrentValue(DynamicGrid.SegmentProperty, Elements.Count)
        Return child
    End Function

    Private Sub AssertDynamicGridSize()
        If Grid.RowCount <> Elements.Count Then
            Grid.RowCount = Elements.Count
        End If
    End Sub

    Public Overrides Sub AfterChildAdded()
        AssertDynamicGridSize()
    End Sub

    Public Overrides Sub AfterChildRemoved()
        AssertDynamicGridSize()
    End Sub
End Class
