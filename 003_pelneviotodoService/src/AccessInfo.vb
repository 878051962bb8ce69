' Pairs one project header with the list of access points that belong to it; AccessInformation
' flattens a sequence of these into one entry per access point.
Imports System.Collections.Generic

Public Class AccessInfo
    Public Property Project As ProjectHeader
        Get
            Return _Project
        End Get
        Set(value As ProjectHeader)
            _Project = value
        End Set
    End Property
    Private _Project As ProjectHeader

    Public Property AccessPoints As List(Of ProjectAccessPoint)
        Get
            Return _AccessPoints
        End Get
        Set(value As List(Of ProjectAccessPoint))
            _AccessPoints = value
        End Set
    End Property
    Private _AccessPoints As List(Of ProjectAccessPoint)
End Class
