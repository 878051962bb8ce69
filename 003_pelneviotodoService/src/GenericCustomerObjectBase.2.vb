' Maps string keys to types and answers unknown keys with ArbitraryCustomerObject instead of
' throwing.
Imports CSharpLibrary

Partial Public MustInherit Class GenericCustomerObjectBase
    Inherits GenericObjectBase


    Public Class GenericCustomerObjectRegister
        Inherits Dictionary(Of String, Type)
        Implements Common.Utilities.ITypeRegister


        Private _Fallback As Type = GetType(ArbitraryCustomerObject)

        Public ReadOnly Property Fallback As Type Implements Common.Utilities.ITypeRegister.Fallback
            Get
                Return _Fallback
            End Get
        End Property

        ''' <summary>
        ''' Declared Shadows rather than Overrides, so only calls through this class or
        ''' ITypeRegister get the fallback. A call through a Dictionary(Of String, Type) reference
        ''' still throws for a missing key.
        ''' </summary>
        Default Public Shadows Property Item(key As String) As Type Implements Common.Utilities.ITypeRegister.Item
            Get
                If Not ContainsKey(key) Then Return _Fallback
                Return MyBase.Item(key)
            End Get
            Set(ByVal value As Type)
                MyBase.Item(key) = value
            End Set
        End Property

        ''' <summary>
        ''' Stores the type under PREFIX &amp; s, so lookups must use the prefixed key.
        ''' </summary>
        Public Sub Register(type As Type, s As String) Implements Common.Utilities.ITypeRegister.Register
            Item(PREFIX & s) = type
        End Sub
    End Class

End Class
