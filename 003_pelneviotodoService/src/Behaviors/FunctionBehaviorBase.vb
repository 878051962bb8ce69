' Labeled behavior that names a script function, stored in the XML attribute Function, shared by
' UniqIDGenerator and ManipulateObjectCommand.
Imports System.Xml.Serialization
Imports pelnevio.Common.Utilities

Namespace Behaviors


    Public MustInherit Class FunctionBehaviorBase
        Inherits LabeledBehaviorBase

        <XmlAttribute("Function")>
        Public Property ScriptFunction As String

    End Class

End Namespace
