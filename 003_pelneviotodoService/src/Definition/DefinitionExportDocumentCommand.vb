' Adds template short name and recipients source attributes to a command, selected in the XML by
' the type name ExportDocument.
Imports System.Xml.Serialization

Namespace Definition
    <XmlRoot("Command")>
    <XmlType("ExportDocument")>
    Public Class DefinitionExportDocumentCommand
        Inherits DefinitionCommand
#Region "Properties"
        <XmlAttribute>
        Public Property TemplateShortName As String

        <XmlAttribute>
        Public Property RecipientsSource As String

#End Region
#Region "Constructors"
#End Region
    End Class
End Namespace
