' Two tabs wrap one service object and differ only in label and sort order: the JSON editor tab
' has Integer.MaxValue so it sorts last, and the main data tab has 0.
Namespace ViewModel
Public Class ViewJsonEditorTab
    Inherits ViewTabWrapper

    Public Sub New(contentData As ViewServiceObject)
        MyBase.New(contentData, "JSON Editor", Integer.MaxValue)
    End Sub
End Class

Public Class ViewMainDataTab
    Inherits ViewTabWrapper

    Public Sub New(obj As ViewServiceObject)
        MyBase.New(obj, obj.Definition.MainTabLabel, 0)
    End Sub

End Class

End Namespace
