Imports System.ComponentModel
Imports System.Windows.Controls

''' <summary>
''' Empty control; its XAML declares no content.
''' </summary>
Public Class CacheInfo
    Inherits UserControl

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub

End Class
