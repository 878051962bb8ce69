' Node for a content group definition that builds its children from the group's items and adds no
' segment to paths and no element to XML export.
Namespace ServiceModel
Public Class ContentGroup
	Inherits ModelBase(Of Definition.DefinitionContentGroup)


	Public Sub New(definition As Definition.DefinitionContentGroup, dataModelProvider As DataModelProvider)
		MyBase.New(definition, dataModelProvider)
		Init(definition)
	End Sub

	''' <summary>
	''' An empty segment gives fields inside the group the same paths they would have directly under
	''' the group's parent.
	''' </summary>
	Protected Overrides Function _GetPathSegment() As String
		Return ""
	End Function
    ''' <summary>
    ''' Replaces the filtered export, so the group is not checked against AcceptPath, and its
    ''' children's elements are returned without a wrapper.
    ''' </summary>
    Public Overrides Function GetXelements(options As XMLExportOptions) As IEnumerable(Of XElement)
        Return Children.SelectMany(Function(c) DirectCast(c, ServiceModelBase).GetXelements(options))
    End Function



End Class
End Namespace
