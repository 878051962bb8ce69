' Shared base for every service model node. It computes paths, gives access to the root, passes
' value updates down the tree and finds children. Paths come from the shared PathHelper, which
' must be set before any path is requested.
Imports pelnevio.Common.Utilities
Namespace ServiceModel
Partial Public MustInherit Class ServiceModelBase
	Inherits HierarchicalObjectBase

	Public Shared PathHelper As ServicePathHelperBase

	Protected Function GetPath() As String
		Return PathHelper.GetPathToRoot(Me, False, False)
	End Function
	''' <summary>
	''' The cast throws InvalidCastException when the root of the tree is not a ServiceObject.
	''' </summary>
	Public ReadOnly Property RootObject As ServiceObject
		Get
			Return CType(Root, ServiceObject)
		End Get
	End Property


	Protected _DataModelProvider As DataModelProvider

	Protected Sub New(dataModelProvider As DataModelProvider)
        _DataModelProvider = dataModelProvider

    End Sub

    ''' <summary>
    ''' Passes the same model to each child in turn; SubObjects overrides this to rebuild its
    ''' entries first.
    ''' </summary>
    Protected Overridable Sub UpdateValues(from As Common.Utilities.DataModel.TodoObjectModel)
        For Each child In Children
            DirectCast(child, ServiceModelBase).UpdateValues(from)
        Next

    End Sub
    Public Function GetChild(Of T As ServiceModelBase)(predicate As Func(Of T, Boolean)) As T
        Return FindChildByPredicate(predicate)
    End Function

    ''' <summary>
    ''' Matches by comparing each candidate's full computed path with the given string.
    ''' </summary>
    Public Function GetChild(Of T As ServiceModelBase)(path As String) As T
        Return FindChildByPredicate(Of T)(Function(c) c.GetPath = path)
    End Function

    Public Function GetFirstChildByLabel(Of T As Definition.DefinitionBase)(label As String) As ModelBase(Of T)
        Return FindChildByPredicate(Of ModelBase(Of T))(Function(c) c.Definition.Label = label)
    End Function

    ''' <summary>
    ''' A dot plus the ID, for example ".Name" for ID Name; ContentGroup and SubObject replace this.
    ''' </summary>
    Protected Overrides Function _GetPathSegment() As String
        Return "." & ID
    End Function
End Class
End Namespace
