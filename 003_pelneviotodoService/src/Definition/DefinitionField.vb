' Supplies the shared behaviour of typed field definitions: it reads a model value as the field's
' model type, exports it as XML, and builds the field's JSON description from its type name, its
' data type and either its flags or its choices.
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Definition.Expressions
Imports pelnevio.todoService.Enumerations
Imports pelnevio.todoService.Syrenia.Expressions

Namespace Definition
Public MustInherit Class DefinitionField(Of TModelType)
    Inherits DefinitionFieldBase

    Public Overrides Function GetModelValueFrom(getter As IModelValueGetter) As Result(Of Object)
        ' Asks the getter for the value typed as TModelType and widens the result to Object, so
        ' callers can handle fields of any model type alike.
        Return getter.GetModelValue(Of TModelType).Cast(Of Object)
    End Function

    Public MustOverride Function _GetFieldTypeName() As String

#Region "New"
    Protected Sub New(DataType As FrameworkDataTypes)
        MyBase.New(DataType)
    End Sub

    Public Overrides Function GetXElements(value As Object, options As XMLExportOptions) As IEnumerable(Of Xml.Linq.XElement)
        Try
            ' A null value exports no element at all. A failure while building the element is
            ' returned as one ExportError element instead of being thrown.
            If value Is Nothing Then Return Enumerable.Empty(Of Xml.Linq.XElement)()

            Return {New Xml.Linq.XElement("Val", value)}
        Catch ex As Exception
            Return {New Xml.Linq.XElement("ExportError", ex.Message)}
        End Try
    End Function

    Public Function GetFieldTypeName() As String
        Return "Field" & _GetFieldTypeName()
    End Function

    Public Overridable Function _GetFlagsJson() As String
        Return ""
    End Function

    Private Function GetFlagsJson() As String
        ' Subclasses add their own flags through _GetFlagsJson, and both parts are joined with a
        ' comma. The fragment starts with a comma because it is appended inside an existing JSON
        ' object.
        Dim allFlags As String = String.Join(",", {Flags.ToString, _GetFlagsJson})
        Return $",""Flags"":""{allFlags}"""
    End Function
#End Region

    Public Overrides Function ToJson() As String
        Dim choicesJsonElement As String = GetFlagsJson()

        ' When choices exist, their JSON replaces the flags fragment entirely, so flags are not
        ' written for such fields.
        If Choices IsNot Nothing Then choicesJsonElement = Choices.ToJson()

        Return ExtractJson(Me, GetFieldTypeName, $",""DataType"":""{DataType}""{choicesJsonElement}")
    End Function

End Class
End Namespace
