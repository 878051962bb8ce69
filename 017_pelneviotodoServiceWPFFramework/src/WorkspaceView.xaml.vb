''' <summary>
''' Interaction logic for WorkspaceView.xaml
''' </summary>
Partial Public Class WorkspaceView
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' The named fields stay Nothing until InitializeComponent has run.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub
End Class
