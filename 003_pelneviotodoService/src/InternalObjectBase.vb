' Base class for the service's stored objects. It supplies a description, a deployment status and
' a parent ID, and sends both DisplayName and ToString through the subclass's _GetDisplayName.
' Each subclass must also decide IsValid, and most declare their own Shared
' ClassDescriptionProperties registered through ClassDescription.Register.
Imports pelnevio.Common.Logging

<Serializable()>
Public MustInherit Class InternalObjectBase
    Inherits GenericInternalObjectBase

    Protected Sub New()

    End Sub

    ''' <summary>
    ''' An object's project is the one named by its ParentID, so setting ParentID also decides
    ''' ProjectID.
    ''' </summary>
    Friend Overrides Function ProjectID() As String
        Return ParentID
    End Function
    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(value As String)
            _Description = value
        End Set
    End Property
    Private _Description As String
    Public Property DeploymentStatus As Enumerations.DeploymentStati
        Get
            Return _DeploymentStatus
        End Get
        Set(value As Enumerations.DeploymentStati)
            _DeploymentStatus = value
        End Set
    End Property
    Private _DeploymentStatus As Enumerations.DeploymentStati

    <System.ComponentModel.Browsable(False)>
    Public Shared ReadOnly Property ClassDescriptionProperties As ClassDescription
        Get
            Return _ClassDescriptionProperties
        End Get
    End Property
    ''' <summary>
    ''' Shared members are not virtual. Reading ClassDescriptionProperties through this base type
    ''' returns Nothing, even when the subclass declares its own registered description.
    ''' </summary>
    Private Shared _ClassDescriptionProperties As ClassDescription = Nothing

    <System.ComponentModel.Browsable(False)>
    Public Property ParentID As String
        Get
            Return _ParentID
        End Get
        Set(value As String)
            _ParentID = value
        End Set
    End Property
    Private _ParentID As String

    <System.ComponentModel.Browsable(False)>
    Public MustOverride ReadOnly Property IsValid As Boolean

    Public MustOverride Function _GetDisplayName() As String

    Public ReadOnly Property DisplayName As String
        Get
            Return _GetDisplayName()
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return _GetDisplayName()
    End Function
    Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)
End Class
