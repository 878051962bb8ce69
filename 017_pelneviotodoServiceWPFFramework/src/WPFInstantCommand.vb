''' <summary>
''' Command that runs a delegate when executed. The label, icon name and delegate are set only by
''' the three-argument constructor.
''' </summary>
Public Class WPFInstantCommand
    Inherits WPFCustomCommandBase
    
    Private _Action As Action

    Public Sub New()
        MyBase.New
    End Sub
    Public Sub New(ByVal label As String, ByVal iconName As String, action As Action)
        Me.Label = label
        Me.IconName = iconName
        _Action = action
    End Sub

    Protected Overrides Sub ExecuteAction()
        _Action.Invoke()
    End Sub
End Class
