Namespace My.Resources

    ''' <summary>
    ''' The project's resources (Resources.resx), read through one ResourceManager.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private _ResourceManager As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
            Get
                If _ResourceManager Is Nothing Then _ResourceManager = New Global.System.Resources.ResourceManager("pelnevio.todoService.DBAccess.Resources", GetType(Resources).Assembly)
                Return _ResourceManager
            End Get
        End Property

        ''' <summary>
        ''' SELECT c.id AS i, c._INF.DocumentID AS d, c._INF.DocumentStatus AS s FROM c WHERE
        ''' </summary>
        Friend ReadOnly Property IDResponseQuery As String
            Get
                Return ResourceManager.GetString("IDResponseQuery")
            End Get
        End Property
    End Module
End Namespace
