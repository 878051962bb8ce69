' Settings for a generated unique ID: its name, an optional prefix, whether the value is a long or
' a string, and a first value kept as text.
Imports System.Xml.Serialization
Imports pelnevio.Common.Utilities

Namespace Behaviors
    Public Class UniqIDGenerator
        Inherits FunctionBehaviorBase

        <XmlAttribute>
        Public Property IDName As String

        <XmlAttribute>
        Public Property Prefix As String = ""

        Public Enum UniqIDTypes
            LongValue
            StringValue
        End Enum

        <XmlAttribute>
        Public Property DataType As UniqIDTypes = UniqIDTypes.LongValue

        <XmlAttribute>
        Public Property FirstValue As String

    End Class
End Namespace
