' Stores one user's custom settings as a Behaviors.Dictionary keyed to a user ID. JSON carries
' them as an XML string, and XMLSettings converts between that string and the live dictionary. The
' object always counts as valid.
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Behaviors
Imports Newtonsoft.Json

Public Class CustomSettings
    Inherits InternalObjectBase

    Public Property UserID As String
        Get
            Return _UserID
        End Get
        Set(value As String)
            _UserID = value
        End Set
    End Property
    Private _UserID As String

    Public Shared ReadOnly Property ClassDescriptionProperties As ClassDescription
        Get
            Return _ClassDescriptionProperties
        End Get
    End Property
    Private Shared _ClassDescriptionProperties As ClassDescription = ClassDescription.Register(Of CustomSettings)("settings", "account-cog", "Benutzer Einstellungen")
    Public Overrides ReadOnly Property IsValid As Boolean
        Get
            Return True
        End Get
    End Property
    Public Property XMLSettings As String
        Get
            ' Reading goes through Settings, which creates an empty dictionary when none exists,
            ' so the string never comes from a Nothing dictionary. Writing replaces the whole
            ' dictionary with the deserialized one.
            Return XMLHelper.SerializeToString(Settings)
        End Get
        Set(value As String)
            _Settings = XMLHelper.DeserializeFromString(Of Behaviors.Dictionary)(value)
        End Set
    End Property
    ''' <summary>
    ''' Left out of JSON because the same data already travels as XMLSettings.
    ''' </summary>
    <JsonIgnore>
    Public Property Settings As Behaviors.Dictionary
        Get
            If _Settings Is Nothing Then _Settings = New Behaviors.Dictionary
            Return _Settings
        End Get
        Set(value As Behaviors.Dictionary)
            _Settings = value
        End Set
    End Property
    Private _Settings As Behaviors.Dictionary
    Public Overrides Function _GetDisplayName() As String
        Return UserID
    End Function
End Class
