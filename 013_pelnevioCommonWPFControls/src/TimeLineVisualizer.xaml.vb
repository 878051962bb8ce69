Imports System.Windows.Controls

Partial Public Class TimeLineVisualizer
    Inherits UserControl
End Class
