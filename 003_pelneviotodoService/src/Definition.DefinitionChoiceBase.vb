' Defines an abstract choice entry that pairs a value with display text. Equality compares only
' ChoiceValue, while ToString, sorting and TextIfNotNothing all work from ChoiceText, so two
' entries can be equal and still sort apart.
Imports pelnevio.todoService.Definition
Imports System.Collections.Generic
Imports pelnevio.Common.Utilities
Imports System.Xml.Serialization

<System.Serializable>
Public MustInherit Class DefinitionChoiceBase
    Inherits pelnevio.todoService.Definition.AnyResourceBase
    Implements IComparable, IComparable(Of DefinitionChoiceBase)

#Region "Public properties"
    <XmlIgnore>
    Public MustOverride Property ChoiceValue As String

    <XmlIgnore>
    Public MustOverride Property ChoiceText As String

#End Region

    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse Not TypeOf obj Is DefinitionChoiceBase Then
            Return False
        End If

        'this is just value equality
        Return DirectCast(obj, DefinitionChoiceBase).ChoiceValue = ChoiceValue
    End Function

    Public Overrides Function ToString() As String
        Return ChoiceText
    End Function

    Public Shared Function TextIfNotNothing(e As DefinitionChoiceBase) As String
        If e Is Nothing Then
            Return ""
        End If
        Return e.ChoiceText
    End Function

    Public Overridable Function GetXElements() As IEnumerable(Of XElement)
        ' Emits the pair as Val and Txt elements; derived classes may override this to add more.
        Return New XElement() {New XElement("Val", ChoiceValue), New XElement("Txt", ChoiceText)}
    End Function

    Public Function CompareToGeneric(obj As Object) As Integer Implements IComparable.CompareTo
        ' TryCast turns any object that is not a choice into Nothing, so it ranks below this
        ' entry.
        Return CompareTo(TryCast(obj, DefinitionChoiceBase))
    End Function

    Public Function CompareTo(other As DefinitionChoiceBase) As Integer Implements IComparable(Of DefinitionChoiceBase).CompareTo
        If other Is Nothing Then
            ' An entry ranks after Nothing, so null entries come first in ascending order.
            Return 1
        End If
        Return Me.ChoiceText.CompareTo(DirectCast(other, DefinitionChoiceBase).ChoiceText)
    End Function
End Class
