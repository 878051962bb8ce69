Imports Newtonsoft.Json
Imports System.Collections.Generic

Partial Public MustInherit Class GenericCustomerObjectBase
    Inherits GenericObjectBase
' -----------------------------------------------------------------------------------------------
' <summary>
'     Maps type names to composite classes.
' </summary>
' -----------------------------------------------------------------------------------------------
    Public Class GenericCustomerObjectRegister
        Inherits Dictionary(Of String, Type)
        Implements pelnevio.Common.Utilities.ITypeRegister

        ' -----------------------------------------------------------------------------------------------
        ' <summary>
        '     Set the Fallback class to ArbitraryCustomerObject.
        ' </summary>
        ' -----------------------------------------------------------------------------------------------
        Public Sub New()
            MyBase.New
            _Fallback = GetType(ArbitraryCustomerObject)
        End Sub
        
        Private _Fallback As Type
        
        ' -----------------------------------------------------------------------------------------------
        ' <summary>
        '     Return the default substitute for unrecognized type names (ArbitraryCustomerObject).
        ' </summary>
        ' -----------------------------------------------------------------------------------------------
        Public ReadOnly Property Fallback As Type
            Get
                Return _Fallback
            End Get
        End Property
        
        ' -----------------------------------------------------------------------------------------------
        ' <summary>
        '     Return the type to which the specified type name is mapped, or Fallback if such name was
        '     not registered.
        ' </summary>
        ' -----------------------------------------------------------------------------------------------
        Default Public Overloads Property Item(key As String) As Type
            Get
                ' Any name not registered, including one passed without PREFIX, yields Fallback
                ' instead of throwing. A Nothing key still throws ArgumentNullException from
                ' ContainsKey.
                If Me.ContainsKey(key) = false Then
                    Return Me.Fallback
                Else
                    ' MyBase is needed here, because Me.Item would call this getter again and
                    ' recurse.
                    Return MyBase.Item(key)
                End If
            End Get
            Set
                ' This indexer only hides the base one. Code that holds this object as a
                ' Dictionary(Of String, Type) gets KeyNotFoundException, not Fallback.
                MyBase.Item(key) = value
            End Set
        End Property
        
        ' -----------------------------------------------------------------------------------------------
        ' <summary>
        '     Map the specified type name (with PREFIX prepended to it) to *type*.
        ' </summary>
        ' -----------------------------------------------------------------------------------------------
        Public Sub Register(type As Type, s As String) Implements Common.Utilities.ITypeRegister.Register
            ' The stored key is PREFIX & s, so lookups must include PREFIX. Registering a name
            ' twice replaces the earlier type without error.
            Item((PREFIX & s)) = type
        End Sub 
    End Class 
End Class
