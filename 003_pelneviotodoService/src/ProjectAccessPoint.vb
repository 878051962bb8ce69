' Describes one access point of a project, with an ID, a display name and a URI, plus the XML body
' inherited from its base. It registers its own class description so that it can be listed and
' shown under its name.
Imports pelnevio.Common.Utilities

<Serializable()>
Public Class ProjectAccessPoint
    Inherits InternalObjectXMLBase

    Public Property AccessPointID As String
        Get
            Return _AccessPointID
        End Get
        Set(value As String)
            _AccessPointID = value
        End Set
    End Property
    Private _AccessPointID As String

    Public Property AccessPointName As String
        Get
            Return _AccessPointName
        End Get
        Set(value As String)
            _AccessPointName = value
        End Set
    End Property
    Private _AccessPointName As String
    Public Property AccessPointURI As String
    Public Overrides ReadOnly Property IsValid As Boolean
        Get
            ' Only the ID counts. A point with no name or URI is still valid, and an unset ID
            ' fails because Nothing <> "" is False.
            Return AccessPointID <> ""

        End Get
    End Property
    Public Shared ReadOnly Property ClassDescriptionProperties As ClassDescription
        Get
            Return _ClassDescriptionProperties
        End Get
    End Property
    Private Shared _ClassDescriptionProperties As ClassDescription = ClassDescription.Register(Of ProjectAccessPoint)("accesspoint", "monitor-dashboard", "Zugriffspunkt")
    Public Overrides Function _GetDisplayName() As String
        Return AccessPointName
    End Function
End Class
