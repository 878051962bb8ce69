''' <summary>
''' Code-behind for a XAML control that adds no members of its own.
''' </summary>
Public Class StatisticField

End Class
