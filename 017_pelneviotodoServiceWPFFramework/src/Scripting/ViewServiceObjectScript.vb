' Wraps a script string and its PropertyBagWrapperBase host as an asynchronous script result bound
' to that host.
Imports pelnevio.todoService.Syrenia
Imports JSUserEngine.Scripting
Imports pelnevio.todoService.WPFFramework.ViewModel

Namespace Scripting
	Public Class ViewServiceObjectScript
		Inherits AsyncScriptResult(Of PropertyBagWrapperBase)

		Public Sub New(script As String, host As PropertyBagWrapperBase)
			MyBase.New(script, host)
		End Sub
	End Class
End Namespace
