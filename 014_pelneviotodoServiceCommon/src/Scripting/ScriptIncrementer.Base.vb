Imports pelnevio.Common.Utilities

Namespace Scripting

    ''' <summary>
    ''' An id factory whose first id and increment step come from a script: MakeIncrementerFactory
    ''' (TodoScriptEngineDeclarations.js) sets FirstValue and an Incrementer delegate.
    ''' </summary>
    Public MustInherit Class ScriptIncrementer(Of T)
        Inherits UniqIDFactory(Of T)

        Public Property FirstValue As T

        ''' <summary>
        ''' Takes the current id and returns the next one.
        ''' </summary>
        Public Property Incrementer As [Delegate]

        Public Overrides ReadOnly Property FirstID As T
            Get
                Return FirstValue
            End Get
        End Property

        Public Overrides Function NextID(currentID As T) As T
            Return CType(Incrementer.DynamicInvoke(currentID), T)
        End Function

    End Class

End Namespace
