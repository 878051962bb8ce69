' Bundles one resource package: a compiled definition, XAML resources, behavior definitions and a
' full script, tagged with a deployment stage and a semantic version. The object only holds these
' values and does no compiling or deployment itself. It is always valid, and it is displayed by
' the definition's version string.
Imports pelnevio.Common.Utilities

Public Class ProjectResources
    Inherits InternalObjectBase

    Public Sub New()


    End Sub
    Public Property DeploymentStage As Enumerations.DeploymentStages
        Get
            Return _DeploymentStage
        End Get
        Set(value As Enumerations.DeploymentStages)
            ' Raises a change notification after the new stage is stored. Of all the properties in
            ' this class, only this one notifies listeners, so bindings to the others see new
            ' values only when they read again.
            _DeploymentStage = value
            RaisePropertyChanged("DeploymentStage")
        End Set
    End Property
    Private _DeploymentStage As Enumerations.DeploymentStages
    ''' <summary>
    ''' Holds the compiled definition. Its StringVersion feeds the display name, and its XML is only
    ''' deserialized through GetDefinition.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property Definition As CompiledDefinition
        Get
            Return _Definition
        End Get
        Set(value As CompiledDefinition)
            _Definition = value
        End Set
    End Property
    Private _Definition As CompiledDefinition
    ''' <summary>
    ''' A separate value from Definition.StringVersion. Changing it does not change the display
    ''' name.
    ''' </summary>
    Public Property Version As SemanticVersioning.SemVersion
        Get
            Return _Version
        End Get
        Set(value As SemanticVersioning.SemVersion)
            _Version = value
        End Set
    End Property
    Private _Version As SemanticVersioning.SemVersion
    <System.ComponentModel.Browsable(False)>
    Public Property XAMLResources As String
        Get
            Return _XAMLResources
        End Get
        Set(value As String)
            _XAMLResources = value
        End Set
    End Property
    Private _XAMLResources As String

    <System.ComponentModel.Browsable(False)>
    Public Property BehaviorDefinitions As String
        Get
            Return _BehaviorDefinitions
        End Get
        Set(value As String)
            _BehaviorDefinitions = value
        End Set
    End Property
    Private _BehaviorDefinitions As String
    <System.ComponentModel.Browsable(False)>
    Public Property FullScript As String
        Get
            Return _FullScript
        End Get
        Set(value As String)
            _FullScript = value
        End Set
    End Property
    Private _FullScript As String

    Public Shared ReadOnly Property ClassDescriptionProperties As ClassDescription
        Get
            Return _ClassDescriptionProperties
        End Get
    End Property
    Private Shared _ClassDescriptionProperties As ClassDescription = ClassDescription.Register(Of ProjectResources)("resources", "package-variant-closed", "Ressourcenpaket")
    ''' <summary>
    ''' Reads Definition.StringVersion; while Definition is not set, the version part is left
    ''' empty. An empty version shows as "Version 0.0.1".
    ''' </summary>
    Public Overrides Function _GetDisplayName() As String
        Return "Version " & Definition?.StringVersion
    End Function
    ''' <summary>
    ''' No field is checked, so even an empty package counts as valid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
        Get
            Return True
        End Get
    End Property
End Class
