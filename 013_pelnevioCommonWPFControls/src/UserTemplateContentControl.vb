' Content control whose static constructor makes WPF look up its default theme style under its own
' type rather than under ContentControl's.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup

Public Class UserTemplateContentControl
    Inherits ContentControl
    Public Sub New()

    End Sub

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(UserTemplateContentControl), New FrameworkPropertyMetadata(GetType(UserTemplateContentControl)))
    End Sub
End Class
