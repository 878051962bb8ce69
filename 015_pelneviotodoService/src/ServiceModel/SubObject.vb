' One entry of a sub-object list, identified by its own object ID and not only by its definition.
' It builds its fields from the definition and exports them inside an Entry element.
Imports System.Xml.Linq
Namespace ServiceModel
Public Class SubObject
    Inherits ModelBase(Of pelnevio.todoService.Definition.DefinitionObject)

    Protected _ObjectID As String

    Public Sub New(definition As pelnevio.todoService.Definition.DefinitionObject, dataModelProvider As DataModelProvider, id As String)
        MyBase.New(definition, dataModelProvider)
        _ObjectID = id
        If definition IsNot Nothing Then
            Init(definition)
        End If
    End Sub

    ''' <summary>
    ''' A root entry uses the bare ID and a nested entry uses brackets, so ID 7 gives "7" at the
    ''' root and "[7]" below a parent.
    ''' </summary>
    Protected Overrides Function _GetPathSegment() As String
        Dim ret As String
        If IsRoot Then
            ret = _ObjectID
        Else
            ret = $"[{_ObjectID}]"
        End If
        Return ret
    End Function

    Protected Overrides Function _GetXElements(options As XMLExportOptions) As IEnumerable(Of XElement)
        Dim ret As New XElement("Entry", Children.Select(Function(Child) DirectCast(Child, ServiceModelBase).GetXelements(options)))
        ret.SetAttributeValue("Id", ID)
        Return {ret}
    End Function


End Class
End Namespace
