' Generic base for nodes bound to a definition. It takes the node ID from the definition, builds
' child nodes from a definition's items, and filters XML export by the definition ID. GetXelements
' applies the AcceptPath check and then calls _GetXElements, which subclasses override for their
' own output.
Imports pelnevio.todoService.Definition
Namespace ServiceModel
Public MustInherit Class ModelBase(Of TDefinition As Definition.DefinitionBase)
	Inherits ServiceModelBase

	Public ReadOnly Property Definition As TDefinition

	Public ReadOnly Property Path As String
		Get
			Return GetPath()
		End Get
	End Property

	Protected Sub New(definition As TDefinition, dataModelProvider As DataModelProvider)
		MyBase.New(dataModelProvider)
		Me._Definition = definition
	End Sub


	Protected Overrides Function _GetID() As String
		Return _Definition.ID
	End Function

	''' <summary>
	''' Maps each item by its type to a Field, SubObjects or ContentGroup that shares this provider,
	''' and skips other item types. Setting Parent attaches the new node under this one, and
	''' ContentGroup and SubObject call Init again, so the tree follows nested definitions.
	''' </summary>
	Protected Sub Init(definition As Definition.DefinitionWithItems)
		For Each def In definition.Items
			Dim newItem As ServiceModelBase = Nothing
			If TypeOf (def) Is Definition.DefinitionFieldBase Then
				newItem = New Field(DirectCast(def, Definition.DefinitionFieldBase), _DataModelProvider)
			ElseIf TypeOf (def) Is Definition.DefinitionSubObject Then
				newItem = New SubObjects(DirectCast(def, Definition.DefinitionSubObject), _DataModelProvider)
			ElseIf TypeOf (def) Is Definition.DefinitionContentGroup Then
				newItem = New ContentGroup(DirectCast(def, Definition.DefinitionContentGroup), _DataModelProvider)
			End If
			If newItem IsNot Nothing Then
				newItem.Parent = Me
			End If
		Next
	End Sub

    Public Function GetDefinitionXElement() As XElement
        Dim ret As New XElement(Definition.ID)
        ret.SetAttributeValue("Label", Definition.Label)
        Return ret
    End Function

    ''' <summary>
    ''' When a subclass adds no output of its own, this falls back to the base export.
    ''' </summary>
    Protected Overridable Function _GetXElements(options As XMLExportOptions) As IEnumerable(Of XElement)
        Return MyBase.GetXelements(options)
    End Function

    Public Overrides Function GetXelements(options As XMLExportOptions) As IEnumerable(Of XElement)
        If Not options.AcceptPath(Definition.ID) Then
            Return Enumerable.Empty(Of XElement)()

        End If
        Return _GetXElements(options)
    End Function
End Class
End Namespace
