' Describes how a library is configured: its fields, object types, paging, source and preload
' paths, setups, batch commands and editing flags. GetExpression yields the root expression for
' the library. Watcher, ViewGenerator, LibraryID and KeepUnique complete the settings a library
' view reads from it.
Imports pelnevio.todoService.Syrenia.Expressions
Imports pelnevio.todoService.Behaviors

Namespace ViewModel

Public Interface ILibraryDescriptor


    Property Fields As FieldCollection
    Property ObjectTypes As String
    Property Paginate As Integer
    Property Paths As String ' P(Project), L(Library),DTY(Documenttype), PrintLayouts(D2net Layouts)
    Property PreloadPaths As String
    Property PreloadRecursive As Boolean


    Property Setups As BehaviorCollection(Of LibrarySetup)
    Property BatchCommands As List(Of ManipulateObjectCommand)
    Property IsReadOnly As Boolean
    Property ShowNewObjectControl As Boolean

    Function GetExpression() As RootExpression


    Property SubObjectPath As String

    Property Watcher As Watcher

    Property ViewGenerator As String
    Property LibraryID As String
    Property KeepUnique As Boolean


End Interface

End Namespace
