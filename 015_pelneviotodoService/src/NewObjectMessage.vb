''' <summary>
''' Carries a target definition and untyped options for a new object.
''' </summary>
Public Class NewObjectMessage
	Public TargetDefinition As Definition.DefinitionObject
	Public Options As Object
End Class
