'''<summary>
'''ExportResources
'''</summary>
Partial Public Class ExportResources
    Inherits Global.System.Windows.ResourceDictionary
    
    Private Shared _Instance As ExportResources
    
    Private Shared _FilePath As String
    
    Private Shared ReadOnly log As Logging.LogService = New Logging.LogService(NLog.LogManager.GetCurrentClassLogger())

    Private Shared _CurrentStyle As StyleModel = Nothing

    Public Shared ReadOnly Property CurrentStyle As StyleModel
        Get
            If _CurrentStyle Is Nothing Then
                _CurrentStyle = New pelnevio.Common.WPFControls.StyleModel()

                _CurrentStyle.LoadStyle()
            End If

            Return _CurrentStyle
        End Get
    End Property

    Public Shared ReadOnly Property Instance As ExportResources
        Get
            If _Instance Is Nothing Then
                _Instance = New ExportResources()
            End If

            Return _Instance
        End Get
    End Property

    Public Sub New()
        Me.InitializeComponent
    End Sub

    Public Shared Function PackURIToStreamReader(ByVal packuri As String) As IO.StreamReader
        Dim streaminfo As System.Windows.Resources.StreamResourceInfo

        Try
            streaminfo = System.Windows.Application.GetResourceStream(New Uri(packuri))

            Return New IO.StreamReader(streaminfo.Stream)
        Catch ex As Exception
            log.Error(ex, "Could Not GetType StreamInfo for {0}", Function() New Object() {packuri})

            Return Nothing
        End Try
    End Function
End Class
