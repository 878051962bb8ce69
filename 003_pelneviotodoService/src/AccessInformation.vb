' Turns received project/access-point groups into a flat list in which every access point carries
' its own project. The parameterless constructor starts from an empty source, so its AccessPoints
' list stays empty.
Imports System.Collections.Generic
Imports pelnevio.Common.Utilities

Public Class AccessInformation
    Inherits UniqueModelBase
    Private _RecievedInfo As IEnumerable(Of AccessInfo)
    Sub New(RecievedInfo As IEnumerable(Of AccessInfo))
        _RecievedInfo = RecievedInfo
    End Sub
    Sub New()
        _RecievedInfo = New List(Of AccessInfo)
    End Sub
    Public ReadOnly Property AccessPoints As List(Of AccessPointInfo)
        Get
            ' The list is built once on first read and then cached, so later changes to the source
            ' are not reflected. Two groups with 3 and 1 points give 4 entries, and each group's
            ' AccessPoints must not be Nothing.
            If _AccessPoints Is Nothing Then
                _AccessPoints = New List(Of AccessPointInfo)
                For Each ai In _RecievedInfo
                    For Each currentAP In ai.AccessPoints
                        _AccessPoints.Add(New AccessPointInfo With {.AccessPoint = currentAP, .Project = ai.Project})
                    Next
                Next
            End If
            Return _AccessPoints
        End Get
    End Property
    Private _AccessPoints As List(Of AccessPointInfo)
End Class
