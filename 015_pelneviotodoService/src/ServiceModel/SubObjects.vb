' Holds a changing list of sub-object entries whose IDs come from the data model, not from the
' definition, so its children are built during value updates and not in the constructor.
Imports System.Xml.Linq
Imports Newtonsoft.Json.Linq
Namespace ServiceModel
Public Class SubObjects
	Inherits ModelBase(Of Definition.DefinitionSubObject)

	Private _SubObjects As Dictionary(Of String, SubObject)

	Public Sub New(definition As pelnevio.todoService.Definition.DefinitionSubObject, dataModelProvider As DataModelProvider)
		MyBase.New(definition, dataModelProvider)
	End Sub

    ''' <summary>
    ''' Clears the current children, adds one entry for each ID the model lists under this node's
    ''' path, then lets the base pass the update down. The recursion must come last, or the new
    ''' entries would not receive their values.
    ''' </summary>
    Protected Overrides Sub UpdateValues(from As Common.Utilities.DataModel.TodoObjectModel)
        Dim path = GetPath()
        ChildrenList.Clear()

        For Each id As String In from.SubObjects(path)
            AddSubObjectByID(id)
        Next
        MyBase.UpdateValues(from)
    End Sub

    Private ReadOnly Property SubObjects As Dictionary(Of String, SubObject)
		Get
			If _SubObjects Is Nothing Then _SubObjects = New Dictionary(Of String, SubObject)
			Return _SubObjects
		End Get
	End Property


	Private Sub AddSubObjectByID(id As String)
		' A repeated ID overwrites the dictionary entry; each entry reuses this node's definition.
		SubObjects(id) = New SubObject(Definition, _DataModelProvider, id)
        SubObjects(id).Parent = Me
	End Sub

    Protected Overrides Function _GetXElements(options As XMLExportOptions) As IEnumerable(Of XElement)
        Dim ret = GetDefinitionXElement()
        ret.Add(Children.Select(Function(child) DirectCast(child, ServiceModelBase).GetXelements(options)))
        Return {ret}
    End Function
End Class
End Namespace
