' Base for customer-defined objects whose definition ID is a fixed prefix plus the name that
' subclasses return from GetDefinitionName. DefinitionID builds such IDs and AssertDefinition
' checks for the prefix. ArbitraryCustomerData strips the prefix when it stores a name. One lazily
' created TypeRegister is shared by all customer types. Label and Description raise change
' notifications through [Set].
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.Interfaces
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public MustInherit Class GenericCustomerObjectBase
    Inherits GenericObjectBase

    Friend Const PREFIX As String = "#GENERIC#"

    Public Shared Function DefinitionID(definition As String) As String
        ' For example, "Invoice" becomes "#GENERIC#Invoice".
        Return PREFIX & definition
    End Function

    Public Shared Function AssertDefinition(def As String) As Boolean
        Return def.HasPrefix(PREFIX, False)
    End Function

    Public MustOverride Function GetDefinitionName() As String

    Protected Sub New()
        MyBase.New()
    End Sub

    Friend Overrides Function ProjectID() As String
        ' Customer objects belong to no project, so their meta information carries an empty
        ' project ID.
        Return ""
    End Function

    Friend Overrides Function GetDefinitionID() As String
        Return DefinitionID(GetDefinitionName())
    End Function

    Private Shared _TypeRegister As GenericCustomerObjectRegister
    Public Shared ReadOnly Property TypeRegister As GenericCustomerObjectRegister
        Get
            ' Created on first access and shared by every customer type.
            If _TypeRegister Is Nothing Then _TypeRegister = New GenericCustomerObjectRegister
            Return _TypeRegister
        End Get
    End Property

    Private _Label As String
    Public Property Label As String
        Get
            Return _Label
        End Get
        Set(value As String)
            [Set](Of String)(Function() Me.Label, _Label, value)
        End Set
    End Property

    Private _Description As String
    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(value As String)
            [Set](Of String)(Function() Me.Description, _Description, value)
        End Set
    End Property

End Class
