''' <summary>
''' Pairs a project header with one of its access points and derives a full address from them.
''' </summary>
Public Class AccessPointInfo

    Public ReadOnly Property FullURI As String
        Get
            Return $"todo.service.{Project.ProjectName}/{AccessPoint.AccessPointURI}"
        End Get
    End Property
    Public Property AccessPoint As ProjectAccessPoint
        Get
            Return _AccessPoint
        End Get
        Set(value As ProjectAccessPoint)
            _AccessPoint = value
        End Set
    End Property
    Private _AccessPoint As ProjectAccessPoint
    Public Property Project As ProjectHeader
        Get
            Return _Project
        End Get
        Set(value As ProjectHeader)
            _Project = value
        End Set
    End Property
    Private _Project As ProjectHeader
End Class
