''' <summary>
''' Turns an IDynamicValueProvider into a late-bound object: each dynamic member get or set is
''' passed to the provider given at construction, and the provider's Boolean tells the binder
''' whether it handled the member.
''' </summary>
Public Class DynamicWrapper
  Inherits Dynamic.DynamicObject

  Private _Source As IDynamicValueProvider
  Public Sub New(source As IDynamicValueProvider)

    _Source = source

  End Sub

  Public Overrides Function TryGetMember(binder As System.Dynamic.GetMemberBinder, ByRef result As Object) As Boolean
    Return _Source.TryGetMember(binder, result)

  End Function

  Public Overrides Function TrySetMember(binder As System.Dynamic.SetMemberBinder, value As Object) As Boolean
    Return _Source.TrySetMember(binder, value)
  End Function
End Class
