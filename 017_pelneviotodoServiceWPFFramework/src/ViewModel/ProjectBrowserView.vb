' Provides one shared project browser developer tool with a fixed display name and a lazily
' created backend provider, which is exposed as an IUriProvider and used by RefreshProject.
Imports pelnevio.Common.Utilities.FileTree
Imports pelnevio.Common.ViewModel
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.WPFFramework.ViewModel

Namespace ViewModel

Public Class ProjectBrowserView
    Inherits DeveloperToolBase


    ''' <summary>
    ''' The private constructor makes this getter the only way to obtain an instance; the first read
    ''' creates it.
    ''' </summary>
    Public Shared ReadOnly Property Singleton As ProjectBrowserView
        Get
            If _Singleton Is Nothing Then _Singleton = New ProjectBrowserView
            Return _Singleton
        End Get
    End Property
    Private Shared _Singleton As ProjectBrowserView

    Private Sub New()

    End Sub

    Protected Overrides Function _GetDisplayName() As Task(Of String)
        Return Task.FromResult("Projekt Browser")
    End Function


    Private _Provider As TodoBackendProvider
    Public Sub RefreshProject(projectID As String)
        _Provider.RefreshProject(projectID)
    End Sub

    Public ReadOnly Property Provider As IUriProvider

        Get
            If _Provider Is Nothing Then
                _Provider = New TodoBackendProvider()
            End If
            Return _Provider
        End Get

    End Property


End Class

End Namespace
