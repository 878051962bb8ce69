' Defines Long and String script incrementers, each nesting a delegate that takes and returns an
' ID of that type.
Namespace Scripting


    Public Class ScriptLongIncrementer
        Inherits ScriptIncrementer(Of Long)
        Public Delegate Function IncrementerDelegate(currentID As Long) As Long

    End Class
    Public Class ScriptStringIncrementer
        Inherits ScriptIncrementer(Of String)
        Public Delegate Function IncrementerDelegate(currentID As String) As String

    End Class

End Namespace
