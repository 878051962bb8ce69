' Lifecycle states that a view object can be in, from loaded through changed, committed and saved.
Namespace Global.pelnevio.todoService.Enumerations

Public Enum ViewObjectStates
    Undefined
    ObjectLoaded
    ObjectChanged
    ObjectCommitted
    ObjectSaved


End Enum

End Namespace
