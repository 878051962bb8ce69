''' <summary>
''' Interaktionslogik für BlankUserControl.xaml
''' </summary>
Partial Public Class BlankUserControl

End Class
