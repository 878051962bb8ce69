''' <summary>
''' Caches ArbitraryCustomerObject documents for one definition fixed at construction, and every
''' instance builds its documents through one shared factory. Its definition check accepts a
''' definition string only when it equals the identifier that GenericCustomerObjectBase.DefinitionID
''' derives from the stored DefinitionID.
''' </summary>
Public Class ArbitraryCustomerObjectCache
    Inherits GenericObjectCache(Of ArbitraryCustomerObject.ArbitraryCustomerData, ArbitraryCustomerObject)

    Private _DefinitionID As String
    Public ReadOnly Property DefinitionID As String
        Get
            Return _DefinitionID
        End Get
    End Property

    Sub New(ByVal database As DBAccess.CustomerDB, ByVal definitionID As String)
        MyBase.New(database, ArbitraryCustomerObjectFactory.Singleton)

        Me._DefinitionID = definitionID
    End Sub

    Protected Overrides Function _AssertDefinition(ByVal def As String) As Boolean
        ' In VB a Nothing string also equals "", so an unset definition throws instead of being
        ' compared.
        If (Me.DefinitionID = "") Then Throw New ArgumentException("DefinitionID not Set")

        Return def = GenericCustomerObjectBase.DefinitionID(Me.DefinitionID)
    End Function

    Private Class ArbitraryCustomerObjectFactory
        Inherits GenericDBDocumentFactory(Of ArbitraryCustomerObject.ArbitraryCustomerData, ArbitraryCustomerObject)

        Private Shared _Singleton As ArbitraryCustomerObjectFactory
        Public Shared ReadOnly Property Singleton As ArbitraryCustomerObjectFactory
            Get
                If _Singleton Is Nothing Then _Singleton = New ArbitraryCustomerObjectFactory
                Return _Singleton
            End Get
        End Property

    End Class

End Class
