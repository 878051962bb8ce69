' Exposes an IDynamicValueProvider through late binding: each dynamic member read or write on the
' wrapper is passed unchanged to the source, whose Boolean result decides success.
Imports System.Dynamic

Partial Public Class DynamicWrapper
    Inherits DynamicObject

    Public Sub New(source As IDynamicValueProvider)
        Me._Source = source
    End Sub

    Public Overrides Function TryGetMember(binder As GetMemberBinder, ByRef result As Object) As Boolean
        Return _Source.TryGetMember(binder, result)
    End Function

    Public Overrides Function TrySetMember(binder As SetMemberBinder, value As Object) As Boolean
        Return _Source.TrySetMember(binder, value)
    End Function
End Class
