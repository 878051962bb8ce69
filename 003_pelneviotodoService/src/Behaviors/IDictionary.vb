' Declares a contract for a list of behaviors plus generic lookups by string key, one of which
' accepts an optional fallback value.
Imports System.Collections.Generic
Imports pelnevio.todoService.Behaviors

Namespace Behaviors

Public Interface IDictionary
    Property Items As List(Of BehaviorBase)

    Function GetItem(Of T As BehaviorBase)(ByVal key As String) As T
    Function TryGetItem(Of T As BehaviorBase)(ByVal key As String, Optional fallback As T = Nothing) As T
End Interface


End Namespace
