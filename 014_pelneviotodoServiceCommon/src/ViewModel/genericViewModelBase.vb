' Base for simple view models whose display name and icon are fixed at construction rather than
' taken from a model or a descriptor.
Imports pelnevio.todoService.ViewModel

Namespace ViewModel
Public MustInherit Class GenericViewModelBase
    Inherits ViewModelBase

    Public Overrides Sub _GetConfirmation(subject As Object, callback As IConfirmer.ConfirmationCallback)
        Throw New NotImplementedException()
    End Sub

    Private _DisplayName As String
    Private _IconName As String

    Protected Sub New(displayName As String, iconName As String)
        ' A new empty Descriptor is passed, so FromDescriptor is never Nothing for these view
        ' models.
        MyBase.New(New Descriptor())
        _DisplayName = displayName
        _IconName = iconName
    End Sub
    ''' <summary>
    ''' Replaces the static-name, label and ToString fallback chain with the name given to the
    ''' constructor.
    ''' </summary>
    Protected Overrides Function _GetDisplayName() As Task(Of String)
        Return Task.FromResult(_DisplayName)
    End Function

    Protected Overrides Function _GetDisplayIcon() As String
        Return _IconName
    End Function
    <Xml.Serialization.XmlType("GenericViewModelDescriptor")>
    Public Class Descriptor : Inherits ViewModelDescriptorBase(Of GenericViewModelBase)

    End Class


End Class
End Namespace
