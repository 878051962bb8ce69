' ServiceObject subtype that adds nothing and only forwards its definition and provider to the
' base.
Namespace ServiceModel
Public Class AnonymousObject
	Inherits ServiceObject


	Public Sub New(definition As Definition.DefinitionObject, dataModelProvider As DataModelProvider)
		MyBase.New(definition, dataModelProvider)
	End Sub


End Class
End Namespace
