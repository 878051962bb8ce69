' Describes a reference field whose value is a list of reference IDs held as strings, with a Mode
' that chooses single or multiple selection. Mode drives both the default editor and the default
' viewer. IDs come in as comma-separated text through ConvertValue, or as a JSON array or string
' through _DeSerializeFromJToken. They go out as Ref elements in GetXElements, and matching is
' handed to the multi-text field's string matching.
Imports System.Xml.Serialization

Imports Newtonsoft.Json.Linq


Namespace Definition

    <XmlRoot("Field")>
    <XmlType("Reference")>
    Public Class DefinitionObjectReference
        Inherits DefinitionField(Of List(Of String))

        Private Shared ReadOnly log As New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger)


        Public Overrides ReadOnly Property DefaultViewerType As Enumerations.ViewerTypes
            Get
                ' Single pick gets the single-reference viewer; every other mode gets the general
                ' reference viewer.
                If Me.Mode = ReferenceSelectionModes.SinglePick Then
                    Return Enumerations.ViewerTypes.SingleReferenceViewer
                End If

                Return Enumerations.ViewerTypes.ReferenceViewer
            End Get
        End Property

        Public Overrides Function _GetFieldTypeName() As String
            Return "Reference"
        End Function

        ''' <summary>
        ''' converts a ',' separated string to a List(Of String)
        ''' </summary>
        ''' <returns></returns>
        Public Overrides Function ConvertValue(from As Object) As Object
            ' The HashSet drops duplicates, so "a,b,a" gives two IDs. Parts are not trimmed, so
            ' "a, b" keeps " b" with its leading space.
            If TypeOf from Is String Then Return New HashSet(Of String)(CStr(from).Split(",")).ToList

            Return MyBase.ConvertValue(from)
        End Function

        Public Overrides ReadOnly Property DotNetType() As Type
            Get
                Return GetType(List(Of String))
            End Get
        End Property

#Region "Selection-Mode"
        ''' <summary>
        ''' gets or sets the Mode of the Field (Single or Multi-Selection)
        ''' </summary>
        ''' <remarks>Default is SinglePick</remarks>
        <XmlAttribute>
        Public Property Mode As ReferenceSelectionModes
#End Region

        Public Sub New()
            MyBase.New(Enumerations.FrameworkDataTypes.CollectionType)

            ' New fields start as single pick. A Mode attribute in the XML replaces this value
            ' after construction.
            Me.Mode = ReferenceSelectionModes.SinglePick
        End Sub

        Public Overrides Function SerializeToString(value As Object) As String
            Throw New NotImplementedException
        End Function

        Public Overrides ReadOnly Property DefaultValue As Object
            Get
                ' A fresh list is returned on each read, so callers that add to the default never
                ' share state.
                Return New List(Of String)
            End Get
        End Property

        Protected Overrides Function _DeSerializeFromJToken(token As JToken) As Object
            Dim v As IEnumerable(Of String) = Nothing

            ' Array tokens give their items as strings, and string tokens are split on commas
            ' without removing duplicates. Any other token type yields Nothing. The result is a
            ' deferred sequence, not a List.
            If token.Type = JTokenType.Array Then
                v = token.Value(Of JArray).Select(Function(SubToken) SubToken.Value(Of String))

            ElseIf token.Type = JTokenType.String Then
                v = token.Value(Of String).Split(",").Select(Function(stringValue) stringValue)

            End If

            Return v
        End Function

        ''' <summary>
        ''' formats values for string output. For references, it generates a comma-separated String from the Reference-IDs.
        ''' </summary>
        ''' <param name="value"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides Function _FormatValue(value As Object) As String
            Throw New NotImplementedException("Definition cannot String-Format reference Value")
        End Function

        ''' <summary>
        ''' Optional selection rules, serialized as a child Selection element.
        ''' </summary>
        <XmlElement("Selection", GetType(ReferenceSelection))>
        Public Property Selection As ReferenceSelection

        Public Overrides ReadOnly Property DefaultEditorType As Enumerations.EditorTypes
            Get
                ' Single pick gets the single-reference picker; any other mode gets the
                ' multi-reference picker.
                If Me.Mode = ReferenceSelectionModes.SinglePick Then Return Enumerations.EditorTypes.SingleReferencePicker

                Return Enumerations.EditorTypes.MultiReferencePicker
            End Get
        End Property

        Protected Overrides Function _Match(objectValue As Object, withValue As String, matchType As Syrenia.Expressions.MatchTypes, matchOptions As Syrenia.Expressions.MatchOptions) As Boolean
            Try
                ' Matching reuses the multi-text field's string logic on the ID list, and any
                ' failure is logged and treated as no match.
                Return DefinitionTextMulti.StringMatch(objectValue, withValue, matchType, matchOptions)

            Catch ex As Exception
                log.Error(ex, "Matching")
                Return False
            End Try
        End Function


        Public Overrides Function GetXElements(value As Object, options As todoService.XMLExportOptions) As System.Collections.Generic.IEnumerable(Of System.Xml.Linq.XElement)
            Try
                Dim eList As New List(Of XElement)

                ' Only JToken values produce Ref elements; a List(Of String) or any other value
                ' exports as an empty list. Example: the string token "7,9" yields
                ' <Ref>7</Ref><Ref>9</Ref>.
                If TypeOf value Is JToken Then
                    Dim v As JToken = CType(value, JToken)

                    If v.Type = JTokenType.Array Then
                        For Each subElement In v.Value(Of JArray).Select(Function(SubToken) SubToken.Value(Of String))
                            eList.Add(New XElement("Ref", subElement))
                        Next

                    ElseIf v.Type = JTokenType.String Then

                        For Each stringValue In v.Value(Of String).Split(",").Select(Function(s) s)
                            eList.Add(New XElement("Ref", stringValue))
                        Next
                    End If


                End If

                Return eList

            Catch ex As Exception
                ' Errors become a single ExportError element instead of propagating to the caller.
                Return {New XElement("ExportError", ex.Message)}
            End Try
        End Function

    End Class

End Namespace
