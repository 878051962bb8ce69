' Holds a date and time format pattern for input and for printing. InputFormat and PrintFormat
' fall back to Format while they are unset, so a single Format can serve both. The shared defaults
' give day.month.year and 24-hour patterns.
Imports System.Xml.Serialization

Namespace Definition
<Serializable()>
    Public Class InOutFormatter
        Public Shared ReadOnly DateDefault As New InOutFormatter() With {.Format = "dd.MM.yyyy"}
        Public Shared ReadOnly TimeDefault As New InOutFormatter() With {.Format = "HH:mm"}
        Public Shared ReadOnly DateTimeDefault As New InOutFormatter() With {.Format = "dd.MM.yyyy HH:mm"}

        Private _InputFormat As String = ""
        Private _PrintFormat As String = ""

        <XmlAttribute>
        Public Property InputFormat As String
            Get
                ' For example, with Format "dd.MM.yyyy" and only PrintFormat set, input uses
                ' "dd.MM.yyyy" while printing uses its own pattern.
                If _InputFormat = "" Then Return Format
                Return _InputFormat
            End Get
            Set(value As String)
                _InputFormat = value
            End Set
        End Property
        <XmlAttribute>
        Public Property PrintFormat As String
            Get
                If _PrintFormat = "" Then Return Format
                Return _PrintFormat
            End Get
            Set(value As String)
                _PrintFormat = value
            End Set
        End Property
        ''' <summary>
        ''' Base pattern that both directions use unless they are overridden; the defaults set only
        ''' this property.
        ''' </summary>
        <XmlAttribute>
        Public Property Format As String



    End Class

End Namespace
