' Extends the GridExtra responsive grid with 24 divisions per row, fixed breakpoints and an
' attached ItemSize property. ItemSize sets a child's column spans for all four size classes at
' once through its change callback.
Imports pelnevio.Common.Utilities
Imports SourceChord.GridExtra
Imports System.Windows

Public Class ResponsiveGrid
    Inherits SourceChord.GridExtra.ResponsiveGrid

    ''' <summary>
    ''' The metadata has no default value, so the callback runs only when ItemSize changes from the
    ''' enum's default. An element whose ItemSize is never changed keeps the grid's own spans.
    ''' </summary>
    Public Shared ReadOnly ItemSizeProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("ItemSize", GetType(ItemSizes), GetType(ResponsiveGrid), New PropertyMetadata(AddressOf ItemSizeChanged))

    Public Sub New()
        MyBase.New()
        MaxDivision = 24
        ' Widths below 800 count as XS, 800 to 1200 as SM, 1200 to 1600 as MD and above that as
        ' LG, each relative to the 24 divisions set above.
        BreakPoints = New BreakPoints() With {.XS_SM = 800, .SM_MD = 1200, .MD_LG = 1600}
    End Sub

    Public Shared Function GetItemSize(ByVal element As DependencyObject) As ItemSizes
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        Return CType(element.GetValue(ItemSizeProperty), ItemSizes)
    End Function

    Public Shared Sub SetItemSize(ByVal element As DependencyObject, ByVal value As ItemSizes)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(ItemSizeProperty, value)
    End Sub

    ' more or less the breakpoints for each bootswatch grid class
    Private Shared Sub ItemSizeChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Example: HalfSize gives spans of 12, 6, 4 and 3 out of 24, which is 2, 4, 6 and 8 items
        ' per row from XS to LG. Any other value falls to the last case and gives 1, 2, 3 and 4
        ' items per row.
        Select Case CType(e.NewValue, ItemSizes)
            Case ItemSizes.DoubleSize
                SetItemSizing(d, 24, 24, 16, 12)
                Return
            Case ItemSizes.HalfSize
                SetItemSizing(d, 12, 6, 4, 3)
                Return
            Case ItemSizes.FullSize
                SetItemSizing(d, 24, 24, 24, 24)
                Return
            Case Else
                SetItemSizing(d, 24, 12, 8, 6)
                Return
        End Select
    End Sub

    ''' <summary>
    ''' Writes the base grid's attached span properties onto the child, one for each size class.
    ''' </summary>
    Private Shared Sub SetItemSizing(d As DependencyObject, xS As Integer, sM As Integer, mD As Integer, lG As Integer)
        d.SetValue(SourceChord.GridExtra.ResponsiveGrid.XSProperty, xS)
        d.SetValue(SourceChord.GridExtra.ResponsiveGrid.SMProperty, sM)
        d.SetValue(SourceChord.GridExtra.ResponsiveGrid.MDProperty, mD)
        d.SetValue(SourceChord.GridExtra.ResponsiveGrid.LGProperty, lG)
    End Sub
End Class
