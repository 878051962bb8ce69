' Stat options that carry only the shared IgnoreEmpty setting, serialized under the type name
' GenericStatOptions.
Imports System.Xml.Serialization

Namespace Behaviors
    <XmlType("GenericStatOptions")>
    Public Class GenericStatOptions
        Inherits StatOptionsBase

    End Class
End Namespace
