Namespace Definition

    ''' <summary>
    ''' Gets the model value
    ''' </summary>
    Public Interface IModelValueGetter
        Function GetModelValue(Of T)() As Common.Utilities.Result(Of T)
    End Interface

    ''' <summary>
    ''' SinglePick is 0, so an uninitialised field of this type reads as SinglePick.
    ''' </summary>
    Public Enum ReferenceSelectionModes
        SinglePick = 0
        MultiPick = 1
    End Enum

End Namespace
