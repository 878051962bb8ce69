Imports System.Dynamic
Imports Newtonsoft.Json
Imports Scriban
Imports Scriban.Runtime

''' <summary>
''' Job Type to render Scriban Templates with data from T
''' </summary>
''' <typeparam name="T"></typeparam>
Public MustInherit Class ScribanJobBase(Of T)
    Inherits JobBase(Of T, String, ScribanJobBase(Of T).Description)

    ''' <summary>
    ''' Returns the IScriptObject from data which is rendered by the Template
    ''' </summary>
    ''' <param name="data"></param>
    ''' <returns></returns>
    Public MustOverride Function GetScriptObject(data As T) As IScriptObject

    Protected Sub New(description As Description)
        MyBase.New(description)
    End Sub

    ''' <summary>
    ''' Sets up the <see cref="Scriban.TemplateContext"/> for the <see cref="SingleSubjectWork(T)"/>.
    ''' Can be overridden to add additional stuff
    ''' </summary>
    ''' <returns></returns>
    Public Overridable Function _GetContext() As TemplateContext
        ' The base context has no extra setup. One context instance is reused for every
        ' subject of the job.
        Return New TemplateContext()
    End Function


    ''' <summary>
    ''' Renders <see cref="Template"/> for <paramref name="input"/>
    ''' </summary>
    ''' <param name="input"></param>
    ''' <returns></returns>
    Public Overrides Function SingleSubjectWork(input As T) As Task(Of String)

        ' Template and TemplateContext are created on first use and then shared by all
        ' subjects, so every subject is rendered with the same parsed template and the same
        ' context.
        Return ScriptOptions.PushAndRenderAsync(GetScriptObject(input), TemplateContext, Template).AsTask()
    End Function

    ''' <summary>
    ''' The Scriban.Template parsed from <see cref="JobDescription.Template"/>
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property Template As Template
        Get
            ' The template is parsed once, on first access. Changing JobDescription.Template
            ' afterwards has no effect on this job instance.
            If _Template Is Nothing Then
                _Template = Scriban.Template.Parse(JobDescription.Template)
            End If

            Return _Template
        End Get
    End Property


    ''' <summary>
    ''' <see cref="Scriban.TemplateContext"/>, initially set from <see cref="_GetContext"/>
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property TemplateContext As TemplateContext
        Get
            ' _GetContext is called only once per job instance, on first access.
            If _TemplateContext Is Nothing Then
                _TemplateContext = _GetContext()
            End If

            Return _TemplateContext
        End Get
    End Property

    Private _Template As Template

    Private _TemplateContext As TemplateContext

    Public Class Description
        Inherits JobDescriptionBase(Of T)

        ''' <summary>
        ''' Template string as defined in <see cref="Scriban.Template"/>
        ''' </summary>
        ''' <returns></returns>
        Public Property Template As String

        Public Sub New()
        End Sub
    End Class

End Class

Public Class ScribanJsonJob
    Inherits ScribanJobBase(Of String)

    ''' <summary>
    ''' Creates a ComplexTypeScriptObject from an ExpandoObject
    ''' </summary>
    Public Shared Function BuildScriptObjectFromExpandoObject(input As ExpandoObject, Optional forceStandardNaming As Boolean = False, Optional escapeForXML As Boolean = False) As ScriptObject
        Dim result = New ScriptObject

        For Each kvp In input
            Dim key = kvp.Key

            ' Renaming applies at every nesting level because the flag is passed down the
            ' recursion.
            If forceStandardNaming Then
                key = StandardMemberRenamer.Rename(kvp.Key)
            End If

            If TypeOf kvp.Value Is ExpandoObject Then
                result.Add(key, BuildScriptObjectFromExpandoObject(kvp.Value, forceStandardNaming, escapeForXML))

            ElseIf TypeOf kvp.Value Is String AndAlso escapeForXML Then
                result.Add(key, EscapeStringForXML(kvp.Value))
            Else
                ' Values other than nested objects and strings, such as numbers, booleans,
                ' null and JSON arrays, are added unchanged. Items inside arrays are neither
                ' renamed, escaped nor converted.
                result.Add(key, kvp.Value)
            End If
        Next

        Return result
    End Function

    Private Shared Function EscapeStringForXML(input As String) As String
        ' Example: "A & B" becomes "A &amp; B".
        Return System.Security.SecurityElement.Escape(input)
    End Function

    Public Sub New(description As ScribanJobBase(Of String).Description)
        MyBase.New(description)
    End Sub

    Public Overrides Function GetScriptObject(data As String) As IScriptObject
        ' The JSON must be an object at the top level. Member names are kept as written, and
        ' string values are XML-escaped.
        Return BuildScriptObjectFromExpandoObject(JsonConvert.DeserializeObject(Of ExpandoObject)(data), False, True)
    End Function

    Public Shared Async Function RenderAsync(templateText As String, JSONdata As String) As Task(Of String)
        Dim renderDescription = New Description()
        renderDescription.Template = templateText
        ' There is a single subject, so the first result of GetResultsAsync is the only one.
        renderDescription.Subjects = {New JobDescriptionBase(Of String).JobSubject() With {.Data = JSONdata}}
        Dim mi = New ScribanJsonJob(renderDescription)
        Dim result = Await mi.GetResultsAsync()
        Dim res = result.First()

        If res.IsSuccess Then
            Return res.Result
        Else
            ' A render failure is raised to the caller instead of being returned as an error
            ' result.
            Throw New Exception(res.Exception)
        End If
    End Function

End Class

Public Class ScribanFunctions

    ''' <summary>
    ''' Culture-dependent parts of the format follow the current culture.
    ''' </summary>
    Public Shared Function Format(input As Date, formatString As String) As String
        Return input.ToString(formatString)
    End Function

    ''' <summary>
    ''' Returns a new list in input order and leaves the input unchanged. Passing Nothing for
    ''' input or f throws.
    ''' </summary>
    Public Shared Function Filter(input As IList, f As Func(Of Object, Boolean)) As IList
        Dim result As New List(Of Object)

        For Each ele In input
            If f.Invoke(ele) Then
                result.Add(ele)
            End If
        Next

        Return result
    End Function
End Class
