' Describes how values are grouped. DataPath names the value. A typed subclass turns an input into
' a group key through _Reduce, and Format turns that key into display text. Reduce and Format are
' public wrappers that route to the protected members, so subclasses change behavior only by
' overriding those.
Imports System.Xml.Serialization
Imports pelnevio.Common.Utilities

Namespace Behaviors

    Public Class GroupDescriptionBase
        Inherits LabeledBehaviorBase

        <XmlAttribute>
        Public Property DataPath As String

        <XmlAttribute>
        Public Property FormatString As String = ""
    End Class


    Public MustInherit Class GroupDescriptionBase(Of TOut)
        Inherits GroupDescriptionBase

        Protected MustOverride Function _Reduce(Input As Object) As TOut

        Public Function Reduce(input As Object) As TOut
            Return _Reduce(input)
        End Function

        Public Function Format(input As TOut) As String
            Return _Format(input)
        End Function

        Protected Overridable Function _Format(Input As TOut) As String
            ' With FormatString "Group {0}" and key 5, the result is "Group 5"; with an empty
            ' FormatString, the key's own ToString is used.
            If FormatString <> "" Then
                Return String.Format(FormatString, Input)
            Else
                Return Input.ToString
            End If
        End Function
    End Class

    <XmlType("ValueGroup")>
    Public Class ValueGroup
        Inherits GroupDescriptionBase(Of Object)

        ''' <summary>
        ''' The raw input itself serves as the group key, so equal values fall into one group.
        ''' </summary>
        Protected Overrides Function _Reduce(Input As Object) As Object
            Return Input
        End Function
    End Class

    <XmlType("TextGroup")>
    Public Class TextGroup
        Inherits GroupDescriptionBase(Of String)

        Protected Overrides Function _Reduce(Input As Object) As String
            Throw New NotImplementedException()
        End Function
    End Class

    <XmlType("DynamicGroup")>
    Public Class DynamicGroup
        Inherits GroupDescriptionBase(Of Object)

        <XmlAttribute>
        Public Property ScriptFunction As String

        Protected Overrides Function _Reduce(Input As Object) As Object
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
