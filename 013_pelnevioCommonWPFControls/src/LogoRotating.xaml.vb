''' <summary>
''' Code-behind for its XAML view, adding no members of its own.
''' </summary>
Public Class LogoRotating

End Class
