Imports System.Dynamic

''' <summary>
''' Für den Zugriff auf Felder von Funktionsdefinition und -Implentierung als Member vom Evaluator.
''' </summary>
Public Class DynamicWrapper
    Inherits DynamicObject

    ''' <summary>
    ''' Source is stored without a check and used on every member read and write.
    ''' </summary>
    Public Sub New(source As IDynamicValueProvider)
        _Source = source
    End Sub

    ''' <summary>
    ''' Returning False makes the binder report a missing member, so the provider alone decides
    ''' which names exist.
    ''' </summary>
    Public Overrides Function TryGetMember(binder As GetMemberBinder, ByRef result As Object) As Boolean
        Return _Source.TryGetMember(binder, result)
    End Function

    Public Overrides Function TrySetMember(binder As SetMemberBinder, value As Object) As Boolean
        Return _Source.TrySetMember(binder, value)
    End Function

    Private _Source As IDynamicValueProvider

End Class
