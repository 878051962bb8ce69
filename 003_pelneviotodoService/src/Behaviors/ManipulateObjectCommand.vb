' Script-function behavior that adds an Icon attribute and keeps no other state.
Imports System.Xml.Serialization
Imports pelnevio.Common.Utilities

Namespace Behaviors
    Public Class ManipulateObjectCommand
        Inherits FunctionBehaviorBase

            <XmlAttribute>
        Public Property Icon As String

    End Class
End Namespace
