' Constructs the control by loading its markup components and adds no further behavior.
Imports System.Windows.Controls

Public Class IntDateRangeEditor
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
