' Adds display text to a behavior: label, description, category and icon name. When a resource is
' resolved, the referring item's label and description are copied over it.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports pelnevio.Common.Utilities

Namespace Behaviors
    Public MustInherit Class LabeledBehaviorBase
        Inherits BehaviorBase

        <XmlAttribute>
        Public Property Label As String = ""

        Public Property Description As String = ""

        <XmlAttribute>
        Public Property Category As String = ""

        <XmlAttribute>
        Public Property IconName As String = ""

        Protected Overrides Function _SetOverrides(source As BehaviorBase) As Boolean
            ' The cast requires source to be a LabeledBehaviorBase; only a non-empty Label or
            ' Description replaces the resource's value, while Category and IconName keep the
            ' resource's values.
            Dim _source As LabeledBehaviorBase = CType(source, LabeledBehaviorBase)

            If _source.Label <> "" Then Label = _source.Label
            If _source.Description <> "" Then Description = _source.Description

            Return True
        End Function
    End Class
End Namespace
