' Behavior whose single text value is the XML element's content; the value may also come from a
' shared resource through Resolve.
Imports System.Xml.Serialization
Imports pelnevio.Common.Utilities

Namespace Behaviors
    <XmlType("Value")>
    Public Class ValueBehavior
        Inherits BehaviorBase

        <XmlText>
        Public Property Value As String

        Public Sub New()

        End Sub

        Public Sub New(ByVal value As String)
            Me.Value = value

        End Sub

        Public Overrides Function ToString() As String
            Return Value
        End Function

        Public Shared Function ResolveValue(source As ValueBehavior) As String
            ' A missing behavior yields ""; otherwise Resolve returns the resource's copy, or the
            ' item itself when no resource is found, and its Value is read.
            If source Is Nothing Then Return ""

            Return source.Resolve(Of ValueBehavior).Value
        End Function

    End Class
End Namespace
