' Leaf node for a field definition. Its value is read from the root object's model by this field's
' path and formatted or exported through the definition.
Namespace ServiceModel
Public Class Field
	Inherits ModelBase(Of pelnevio.todoService.Definition.DefinitionFieldBase)


	Public Sub New(definition As Definition.DefinitionFieldBase, dataModelProvider As DataModelProvider)
		MyBase.New(definition, dataModelProvider)

	End Sub

	Public ReadOnly Property CurrentValue As Object
		Get
			' Depends on RootObject, so the field must sit under a ServiceObject root.
			Return RootObject._Model.Value(GetPath)
		End Get
	End Property

    Public ReadOnly Property FormattedValue As String
        Get
            Return Definition.FormatValue(CurrentValue)
        End Get
    End Property

    ''' <summary>
    ''' Returns one element named after the definition ID, with a Label attribute, that holds the
    ''' definition's output for the current value; returns nothing when the ID is not accepted.
    ''' </summary>
    Protected Overrides Function _GetXElements(options As XMLExportOptions) As IEnumerable(Of XElement)
        If Not options.AcceptPath(Definition.ID) Then
            Return Enumerable.Empty(Of XElement)()
        End If
        Dim ret As XElement = GetDefinitionXElement()
        ret.Add(Definition.GetXElements(CurrentValue, options))
        Return {ret}
    End Function

End Class
End Namespace
