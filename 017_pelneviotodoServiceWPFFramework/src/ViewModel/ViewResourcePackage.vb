Imports pelnevio.Framework.ViewModel

Namespace ViewModel
''' <summary>
''' View-model for a model object that is expected to be a ProjectResources, which it exposes with
''' that type through Package.
''' </summary>
Public Class ViewResourcePackage
	Inherits ViewInternalObjectBase


	''' <summary>
	''' Adds no state of its own; all three arguments go straight to the ViewInternalObjectBase
	''' constructor.
	''' </summary>
	Public Sub New(modelObject As InternalObjectBase, displayContext As WorkspaceContext, desc As pelnevio.todoService.ViewModel.ViewModelDescriptorBase)
		MyBase.New(modelObject, displayContext, desc)

	End Sub

	''' <summary>
	''' Typed view of the inherited Target, cast again on every access rather than cached, so it
	''' always reflects the current Target.
	''' </summary>
	Public ReadOnly Property Package As ProjectResources
		Get
			' DirectCast throws InvalidCastException when Target is not a ProjectResources.
			Return DirectCast(Target, ProjectResources)
		End Get
	End Property

End Class
End Namespace
