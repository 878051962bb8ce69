' A GridSplitter placed in a given row, stretched horizontally, bottom-aligned and 10 units high
' with a red background.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class DynamicGridItemSplitter
    Inherits GridSplitter

    Public Sub New(row As Integer)
        Me.HorizontalAlignment = HorizontalAlignment.Stretch
        Me.VerticalAlignment = VerticalAlignment.Bottom
        Me.Height = 10
        Me.Background = New SolidColorBrush(Colors.Red)
        Me.SetCurrentValue(Grid.RowProperty, row)
    End Sub

End Class
