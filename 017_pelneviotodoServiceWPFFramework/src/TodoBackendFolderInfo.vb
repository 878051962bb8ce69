Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.Definition

''' <summary>
''' Wraps a ClassDescription as a folder entry, exposing its short id as SchemeName along with a
''' display name. GetInstance clones the entry with a project id attached and wraps the clone in a
''' StaticValue.
''' </summary>
Public Class TodoBackendFolderInfo
    Public ReadOnly SchemeName As String

    Private _Description As ClassDescription
    Private _ProjectID As String

    Public ReadOnly Property Description As ClassDescription
        Get
            Return _Description
        End Get
    End Property
    Public ReadOnly Property ProjectID As String
        Get
            Return _ProjectID
        End Get
    End Property

    Sub New(desc As ClassDescription)
        _Description = desc
        SchemeName = Description.ShortID
    End Sub
    Public ReadOnly Property DisplayName As String
        Get
            Try
                ' If reading the description's name throws, only the prefix is returned.
                Return "ZZZZZZ" & Description.DisplayName
            Catch ex As Exception
                Return "ZZZZZZ"
            End Try
        End Get
    End Property
    Public ReadOnly Property ViewModel As TodoBackendFolderInfo
        Get
            Return Me
        End Get
    End Property
    Function GetInstance(id As String) As StaticValue(Of TodoBackendFolderInfo)
        ' The copy shares the scheme and description but carries its own ProjectID.
        Return StaticValue.From(New TodoBackendFolderInfo(Me, id))
    End Function
    Private Sub New(orig As TodoBackendFolderInfo, id As String)
        SchemeName = orig.SchemeName
        _Description = orig.Description
        _ProjectID = id
    End Sub

    Public Overrides Function ToString() As String
        ' Unlike DisplayName, this has no prefix and no fallback.
        Return Description.DisplayName
    End Function
End Class
