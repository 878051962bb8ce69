' Tracks the current session's access point, project and user as observable properties and derives
' a logged-in flag from the three of them.
Imports System.Runtime.InteropServices.WindowsRuntime
Imports pelnevio.Common.Abstract
Imports pelnevio.Common.Logging
Imports Syrenia

Public Class SessionContext
    Inherits GalaSoft.MvvmLight.ObservableObject

    Public Property AccessPoint As ProjectAccessPoint
        Set(value As ProjectAccessPoint)
            ' Set returns True only when the value actually changed, so the IsLoggedIn
            ' notification fires only on a real change. Project and User use the same pattern.
            If MyBase.Set(Function() AccessPoint, _AccessPoint, value) Then RaisePropertyChanged(Function() IsLoggedIn)
        End Set
        Get
            Return _AccessPoint
        End Get
    End Property
    Private _AccessPoint As ProjectAccessPoint


    Public Property Project As ProjectHeader
        Set(value As ProjectHeader)
            If MyBase.Set(Function() Project, _Project, value) Then RaisePropertyChanged(Function() IsLoggedIn)
        End Set
        Get
            Return _Project
        End Get
    End Property
    Private _Project As ProjectHeader

    Public Property User As FrameworkUser
        Set(value As FrameworkUser)
            If MyBase.Set(Function() User, _User, value) Then RaisePropertyChanged(Function() IsLoggedIn)
        End Set
        Get
            Return _User
        End Get
    End Property
    Private _User As FrameworkUser

    Public ReadOnly Property SessionID As String
        Get
            ' An unset Guid equals Guid.Empty, so the ID is generated on first read and stays the
            ' same afterwards.
            If _SessionID = Nothing Then
                _SessionID = Guid.NewGuid
            End If
            Return _SessionID.ToString
        End Get
    End Property
    Private _SessionID As Guid

    Public ReadOnly Property IsLoggedIn As Boolean
        Get
            ' True only when user, project and access point are all set.
            Return Not User Is Nothing AndAlso
                    Not Project Is Nothing AndAlso
                    Not AccessPoint Is Nothing
        End Get
    End Property

    Private Shared log As New LogService(NLog.LogManager.GetCurrentClassLogger)
End Class
