' Sets up a Word document generator over script objects. The three constructors decide whether the
' user picks the template or a template is preselected by ID.
Imports pelnevio.todoService.Common

Namespace ViewModel
Partial Public Class DynamicWordTemplateCreator
	Inherits ViewWordDocumentGeneratorBase(Of ObservableScriptObject)

	Public Sub New(sourceItems As IEnumerable(Of ObservableScriptObject))
		MyBase.New(sourceItems)
		UserCanChooseTemplate = True
	End Sub

	Public Sub New()
		MyBase.New(New List(Of ObservableScriptObject))

	End Sub

	Public Sub New(sourceItems As IEnumerable, templateID As String)
		Me.New(sourceItems.Cast(Of Object).Select(Function(Item) DirectCast(Item, ObservableScriptObject)))
		UserCanChooseTemplate = False
		' First throws if no attachment's target has this ID.
		SelectedAttachment = AttachmentList.AttachmentList.Value.First(Function(t) t.Target.Id = templateID)
	End Sub

End Class
End Namespace
