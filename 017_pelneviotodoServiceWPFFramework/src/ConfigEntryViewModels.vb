' Defines a configuration entry whose stored value is a view-model collection.
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common

Public Class ConfigEntryViewModels
    Inherits ConfigFileBase.ConfigEntry(Of ViewModelCollection)

    Public Overrides Property Value As ViewModelCollection

End Class
