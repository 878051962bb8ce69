' A Markdown view model takes its text from its descriptor. The shared Changelog instance is built
' on first access from the current changelog text, with a fixed icon and label, and is then
' reused.
Imports pelnevio.todoService.ViewModel
Imports pelnevio.Common.WPFControls
Imports System.Xml.Serialization

Namespace ViewModel
   Public Class ViewMarkdown
      Inherits ConfirmableViewModelBase

      Public Sub New(desc As ViewModelDescriptorBase)
         MyBase.New(desc)
      End Sub

      <XmlType("Markdown")>
      Public Class Descriptor
         Inherits ViewModelDescriptorBase(Of ViewMarkdown)
         Property MarkdownText As String
      End Class

      Private Shared _Changelog As ViewMarkdown
      ''' <summary>
      ''' The descriptor keeps the text read at the first access, so later changelog text is not
      ''' shown by this instance.
      ''' </summary>
      Public Shared ReadOnly Property Changelog As ViewMarkdown
         Get
            If _Changelog Is Nothing Then
               _Changelog = New ViewMarkdown(New Descriptor() With {
                  .MarkdownText = WPFServiceLocator.CurrentChangelog.Text,
                  .IconName = "package-variant",
                  .Label = "Update News"
               })
            End If
            Return _Changelog
         End Get
      End Property

   End Class
End Namespace
