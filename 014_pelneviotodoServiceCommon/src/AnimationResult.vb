''' <summary>
''' How an animation started through IAnimationProvider ended.
''' </summary>
Public Enum AnimationResult
    Undefined
    Completed
    Interrupted
End Enum
