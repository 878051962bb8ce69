''' <summary>
''' Command, serialized in XML as "Script", that copies another command's description and targets
''' one row. When it runs, it passes Action and that row to ViewServiceObjectScript and starts
''' GetValueAsync without waiting for it.
''' </summary>
<System.Xml.Serialization.XmlType("Script")> Public Class WPFScriptCommand
    Inherits WPFCustomCommandBase

    Private _Target As ViewModel.LibraryRowWrapper
    Public Sub New()
        MyBase.New
    End Sub
    Public Sub New(target As ViewModel.LibraryRowWrapper, from As CommandDescriptionBase)
        Me.CloneFrom(from)
        _Target = target
    End Sub

    Protected Overrides Sub ExecuteAction()
        Dim vs As New Scripting.ViewServiceObjectScript(Me.Action, _Target)
        vs.GetValueAsync()
    End Sub
End Class
