''' <summary>
''' Caches EmailTemplate documents built by the default generic factory, and accepts only the
''' definition derived from EmailTemplate.DefinitionIdentifier.
''' </summary>
Public Class EmailTemplateCache
    Inherits GenericObjectCache(Of EmailTemplate.Data, EmailTemplate)

    Sub New(ByVal database As DBAccess.CustomerDB)
        MyBase.New(database)

    End Sub

    Protected Overrides Function _AssertDefinition(def As String) As Boolean
        Return def = GenericCustomerObjectBase.DefinitionID(EmailTemplate.DefinitionIdentifier)
    End Function
End Class
