' Export settings: file and sheet names, an Excel or XML target, and a list of typed fields. The
' XML element name selects the field class. For example, Int becomes Field(Of Long) and CalcFloat
' becomes FieldFormula(Of Double), whose element text is the formula.
Imports System.Xml.Serialization
Imports pelnevio.todoService.Behaviors

<XmlType("Export")>
Public Class ExportDefinition
    Inherits LabeledBehaviorBase

    <XmlAttribute>
    Public Property FileName As String

    <XmlAttribute>
    Public Property SheetName As String

    <XmlAttribute>
    Public Property TargetType As TargetTypes = TargetTypes.Excel

    ''' <summary>
    ''' Each element name maps to one concrete field class for reading and writing, so another field
    ''' type needs its own XmlElement line here.
    ''' </summary>
    <XmlElement("Text", GetType(Field(Of String)))>
    <XmlElement("Float", GetType(Field(Of Double)))>
    <XmlElement("Int", GetType(Field(Of Long)))>
    <XmlElement("CalcFloat", GetType(FieldFormula(Of Double)))>
    Public Property Items As New List(Of FieldBase)

    Public MustInherit Class FieldBase
        <XmlAttribute>
        Public Property Path As String

        <XmlAttribute>
        Public Property Label As String

        Public MustOverride Function GetDataType() As Type
    End Class

    Public Class FieldFormula(Of T)
        Inherits Field(Of T)

        <XmlText>
        Public Property Formula As String
    End Class

    Public Class Field(Of DataType)
        Inherits FieldBase

        ''' <summary>
        ''' Reports the type argument, for example Double for a Float or CalcFloat field.
        ''' </summary>
        Public Overrides Function GetDataType() As Type
            Return GetType(DataType)
        End Function

    End Class

    Public Enum TargetTypes
        Excel
        XML
    End Enum
End Class
