' Holds a field value whose view and model values share one type and pass through unchanged in
' both directions. For XML export it always writes the raw value as Val. When the field definition
' has at least one choice entry, it also writes the formatted text as Txt.
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.Common
Imports System.Xml.Linq
Imports pelnevio.todoService.Common.Properties

Namespace ViewModel
    Public Class ViewServiceValueBaseDirect(Of T, TDefinition As DefinitionFieldBase)
        Inherits ViewServiceValueBase(Of T, T, TDefinition)

        Public Sub New(ByVal SourceViewProperty As ViewServiceProperty, ByVal fallbackValue As T)
            MyBase.New(SourceViewProperty, False, fallbackValue)
        End Sub

        Public Overrides Function GetViewValueFromModelValue(modelValue As T) As T
            Return modelValue
        End Function

        Public Overrides Function GetModelValueFromViewValue(sourceValue As T) As T
            Return sourceValue
        End Function

        Public Overrides Function GetXElements() As IEnumerable(Of XElement)
            ' Choices and Entries are each checked for Nothing before Count, so a definition
            ' without choices writes only Val instead of throwing.
            If Definition.Choices IsNot Nothing AndAlso Definition.Choices.Entries IsNot Nothing AndAlso Definition.Choices.Entries.Count > 0 Then
                Return {
                    New XElement("Val", Value),
                    New XElement("Txt", FormattedValue)
                }
            End If
            Return {New XElement("Val", Value)}
        End Function

    End Class
End Namespace
