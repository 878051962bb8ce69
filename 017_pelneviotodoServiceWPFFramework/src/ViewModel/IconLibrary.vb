' Exposes the converter's list of icon names for binding, with no model object behind it. The
' nested Descriptor lets the view be described and XML-serialized under the type name
' "IconLibrary".
Imports pelnevio.Common.ObjectDefinitions
Imports pelnevio.Common.ObjectModel
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.XMLHelper
Imports pelnevio.Common.ViewModel
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.ViewModel
Imports pelnevio.todoService.Common.ViewModel
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace ViewModel
Public Class IconLibrary
    Inherits ConfirmableViewModelBase


    Public Sub New()
        ' The cast to ViewModelDescriptorBase picks the base constructor overload that takes a
        ' descriptor, and passes none.
        MyBase.New(CType(Nothing, ViewModelDescriptorBase))
    End Sub

    Public ReadOnly Property Icons As StringToMDIFontConverter.MDIIconList
        Get
            Return StringToMDIFontConverter.IconNames
        End Get
    End Property


#Region "Descriptor - Base Requirements for Generelles"

    <XmlType("IconLibrary")>
    Public Class Descriptor
        Inherits ViewModelDescriptorBase(Of IconLibrary)

    End Class
#End Region

End Class
End Namespace
