' Shared construction helpers for busy-overlay interactors. Both generic factories create the
' requested subclass through its parameterless constructor and set the header title and optional
' icon. They then fill BusyContent, either with a scrollable flow document of the message text or
' with any object, which is rendered through a dynamic template selector.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports pelnevio.Common
Imports pelnevio.Common.Utilities

Public MustInherit Class WPFInteractorBase
    Inherits BusyViewBase

    Protected Shared Function MakeGenericWithFlowDocument(Of T As WPFInteractorBase)(title As String, Optional icon As String = "", Optional message As String = "") As T

        ' Activator.CreateInstance(Of T) requires T to have a public parameterless constructor and
        ' throws if it has none.
        Dim inte = [Activator].CreateInstance(Of T)()

        inte.BusyHeader.Content = title

        If Not icon = "" Then
            inte.BusyHeader.IconName = icon
        End If

        ' An empty message leaves BusyContent as it was.
        If Not message = "" Then
            Dim scroller = New FlowDocumentScrollViewer()
            scroller.Document = MakeDocument(message)
            ' The viewer is capped at 240 units high and fixed at 480 wide, so longer text
            ' scrolls.
            scroller.MaxHeight = 240
            scroller.Width = 480
            inte.BusyContent = scroller
        End If

        Return inte
    End Function

    Protected Shared Function MakeGenericWithContent(Of T As WPFInteractorBase)(title As String, content As Object, Optional icon As String = "") As T

        Dim inte = [Activator].CreateInstance(Of T)()

        inte.BusyHeader.Content = title

        If Not icon = "" Then
            inte.BusyHeader.IconName = icon
        End If

        Dim contentHost = New ContentControl With {.Content = content}
        contentHost.ContentTemplateSelector = New WPFControls.DynamicTemplateSelector()
        ' The _DialogTemplates resource is looked up from the new, not yet attached control;
        ' FindResource throws if that key cannot be found.
        contentHost.SetValue(WPFControls.DynamicTemplateSelector.TemplatesProperty, contentHost.FindResource("_DialogTemplates"))
        inte.BusyContent = contentHost

        Return inte
    End Function

    Private Shared Function MakeDocument(text As String) As FlowDocument
        Dim doc = New FlowDocument(New Paragraph(New Run(text)))
        ' Text is set in Segoe UI and left-aligned, whatever the host's default document style is.
        doc.FontFamily = New FontFamily("Segoe UI")
        doc.TextAlignment = TextAlignment.Left

        Return doc
    End Function
End Class
