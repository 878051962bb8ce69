' Defines a confirmable view model titled "Configuration Editor" with a fixed icon. Its nested
' descriptor serializes under the XML type name ConfigurationEditor and exposes one shared, lazily
' created instance.
Imports System.Xml.Serialization
Imports pelnevio.Common.WPFControls
Imports GalaSoft.MvvmLight
Imports pelnevio.todoService.ViewModel

Namespace ViewModel


Public Class ViewDevelopmentEditor
    Inherits ConfirmableViewModelBase

    Public Sub New(desc As ViewModelDescriptorBase)
        MyBase.New(desc)
    End Sub

    Protected Overrides Function _GetDisplayName() As Task(Of String)
        Return Task.FromResult("Configuration Editor")
    End Function

    Protected Overrides Function _GetDisplayIcon() As String
        Return "circle-edit-outline"
    End Function

    <XmlType("ConfigurationEditor")>
    Public Class Descriptor
        Inherits ViewModelDescriptorBase(Of ViewDevelopmentEditor)

        Private Shared _Default As Descriptor
        Public Shared ReadOnly Property [Default]() As Descriptor
            Get
                ' Created on first read and then reused, so every later caller gets the same
                ' descriptor object.
                If Descriptor._Default Is Nothing Then
                    Descriptor._Default = New Descriptor
                End If
                Return Descriptor._Default
            End Get
        End Property

    End Class

End Class

End Namespace
