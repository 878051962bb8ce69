' Contract for applying a LibrarySetup and for capturing the current one.
Imports pelnevio.todoService.Behaviors

Public Interface ILibrarySetupHandler

    Sub ApplySetup(setup As LibrarySetup)
    Function ExtractCurrentSetup() As LibrarySetup

End Interface
