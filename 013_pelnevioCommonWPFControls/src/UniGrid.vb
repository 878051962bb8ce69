Imports System.Windows.Controls.Primitives

''' <summary>
''' An ItemsControl that lays its items out in a UniformGrid with Rows rows (0 lets the grid
''' choose), as the calendar does for the seven days of a week.
''' </summary>
Public Class UniGrid
    Inherits ItemsControl

    Public Shared ReadOnly RowsProperty As DependencyProperty = DependencyProperty.Register("Rows", GetType(Integer), GetType(UniGrid), New PropertyMetadata(0))
    Public Property Rows As Integer
        Get
            Return CInt(GetValue(RowsProperty))
        End Get
        Set(value As Integer)
            SetValue(RowsProperty, value)
        End Set
    End Property

    Shared Sub New()
        Dim panel As New FrameworkElementFactory(GetType(UniformGrid))
        panel.SetBinding(UniformGrid.RowsProperty, New Binding("Rows") With {.RelativeSource = New RelativeSource(RelativeSourceMode.FindAncestor, GetType(UniGrid), 1)})
        Dim template As New ItemsPanelTemplate(panel)
        template.Seal()
        ItemsPanelProperty.OverrideMetadata(GetType(UniGrid), New FrameworkPropertyMetadata(template))
    End Sub
End Class
