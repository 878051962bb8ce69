Imports pelnevio.Common.Utilities

Namespace Global.pelnevio.todoService.Common

    ''' <summary>
    ''' Cache of the program's own documents (projects, definitions, access points, users,
    ''' resources, settings: InternalDBDocument) in the service database, as ServiceObjectCache is
    ''' for customer records. WPFServiceLocator registers it (ServiceObjects).
    ''' </summary>
    Public Class InternalObjectCache
        Inherits DBItemCacheBase(Of InternalDBDocument)

        Public Sub New(database As DBAccess.ServiceDB)
            MyBase.New(database, InternalDBDocument.Factory.Default)
        End Sub

        ''' <summary>
        ''' A definition belongs here when it names a type of the InternalObjectBase hierarchy.
        ''' </summary>
        Protected Overrides Function _AssertDefinition(def As String) As Boolean
            Return InternalDBDocument.FindTypeByTypeName(def) IsNot Nothing
        End Function

    End Class

End Namespace
