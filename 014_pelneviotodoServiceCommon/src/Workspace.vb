' A base workspace model and two concrete ones, observable through MVVM Light, which all report
' the same unique model key, "#Workspace", whatever the subclass.
Imports GalaSoft.MvvmLight
Imports pelnevio.Common.Utilities.Interfaces

Public MustInherit Class WorkspaceBase
    Inherits ObservableObject
    Implements IUniqueModel
    Public ReadOnly Property UniqueModelKey As String Implements IUniqueModel.UniqueModelKey
        Get
            Return "#Workspace"
        End Get
    End Property
End Class
Public Class DeveloperWorkspace
    Inherits WorkspaceBase

End Class
Public Class CustomerWorkspace
    Inherits WorkspaceBase

End Class
