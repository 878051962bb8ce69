' Exposes a wrapped dynamic object to Scriban templates as a script object, so templates can read
' its members and keep variables of their own. TrySetValue stores each template assignment in a
' private dictionary. TryGetValue checks that dictionary first and otherwise falls back to the
' wrapped object's dynamic members, escaping those values with the options recovered from the
' template context. RenderTextScript parses a template string, builds a new TemplateContext with
' the given options applied, and passes this object, the context and the template to
' ScriptOptions.PushAndRender.
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.Interfaces
Imports pelnevio.Common.Logging
Imports NLog
Imports Scriban
Imports Scriban.Runtime
Imports Scriban.Parsing
Imports System.Dynamic

Public Class ObservableScriptObject
    Inherits ObservableObjectWrapper
    Implements ITextScriptable
    Implements IScriptObject
    Implements IUniqueModel


    Private Shared ReadOnly log As LogService = New LogService(LogManager.GetCurrentClassLogger())


    Sub New(SourceObject As DynamicObject)
        MyBase.New(SourceObject)
    End Sub


    Sub New(SourceObject As DynamicObject, reactiveMembers As IList)
        MyBase.New(SourceObject, reactiveMembers)
    End Sub


    Property AdditionalOverrides As IDictionary(Of String, Object) Implements ITextScriptable.AdditionalOverrides

    ReadOnly Property Count As Integer = 0 Implements IScriptObject.Count
    Property IsReadOnly As Boolean = False Implements IScriptObject.IsReadOnly

    ''' <summary>
    ''' A new GUID is drawn for each instance, so two wrappers around the same source object still
    ''' get different keys.
    ''' </summary>
    Private _UID As String = Guid.NewGuid().ToString()
    Public ReadOnly Property UniqueModelKey As String Implements IUniqueModel.UniqueModelKey
        Get
            Return _UID
        End Get
    End Property


    ''' <summary>
    ''' The dictionary is never cleared, so a variable a template assigns stays visible in later
    ''' renders that use the same instance.
    ''' </summary>
    Private _Variables As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
    Public Function TrySetValue(context As TemplateContext, ByVal span As Parsing.SourceSpan, ByVal member As String, ByVal value As Object, ByVal [readOnly] As Boolean) As Boolean Implements IScriptObject.TrySetValue
        ' A later assignment to the same name replaces the earlier value, and the method reports
        ' success for any member.
        _Variables(member) = value
        Return True
    End Function


    Public Sub SetReadOnly(ByVal member As String, ByVal [readOnly] As Boolean) Implements IScriptObject.SetReadOnly
        Throw New NotImplementedException()
    End Sub


    Public Function RenderTextScript(textTemplate As String, Optional Options As ScriptOptions = Nothing) As String Implements ITextScriptable.RenderTextScript

        Dim parsedTemplate As Template
        Try
            parsedTemplate = Template.Parse(textTemplate)
        Catch ex As Exception
            log.Error(ex, "Error while Rendering TextScript")
            ' When parsing throws, the caller gets the template text back unrendered instead of an
            ' exception, unlike the Template overload, which rethrows.
            Return textTemplate
        End Try
        Return RenderTextScript(parsedTemplate, Options)
    End Function


    Public Function RenderTextScript(template As Template, Optional Options As ScriptOptions = Nothing) As String Implements ITextScriptable.RenderTextScript

        Try
            Dim context = New TemplateContext()
            ' With no options the context keeps its defaults.
            If Options IsNot Nothing Then Options.Apply(context)

            Return ScriptOptions.PushAndRender(Me, context, template)
        Catch ex As Exception
            log.Error(ex, "Error while Rendering TextScript")
            ' If rendering fails, the exception is passed on to the caller.
            Throw
        End Try
    End Function


    Public Function GetMembers() As IEnumerable(Of String) Implements IScriptObject.GetMembers
        Throw New NotImplementedException()
    End Function


    Public Function Contains(ByVal member As String) As Boolean Implements IScriptObject.Contains
        Throw New NotImplementedException()
    End Function


    Public Function TryGetValue(context As TemplateContext, ByVal span As Parsing.SourceSpan, ByVal member As String, ByRef value As Object) As Boolean Implements IScriptObject.TryGetValue
        Dim templateOptions = ScriptOptions.FromTemplateContext(context)

        ' Template variables shadow source members of the same name and are returned without
        ' escaping. For example, after a template assigns name = "<b>", reading name yields "<b>"
        ' as is.
        If _Variables.ContainsKey(member) Then
            value = _Variables(member)
            Return True
        End If

        Dim found = MyBase.TryGetDynamicMemberValue(member, value)
        ' Escaping runs whether or not the lookup found the member, on whatever value
        ' TryGetDynamicMemberValue left in value.
        value = templateOptions.Escape(value)
        Return found

    End Function

    Public Function CanWrite(ByVal member As String) As Boolean Implements IScriptObject.CanWrite
        ' Every member is reported as writable, regardless of the name.
        Return True
    End Function

    Public Function Remove(ByVal member As String) As Boolean Implements IScriptObject.Remove
        Throw New NotImplementedException()
    End Function

    Public Function Clone(ByVal deep As Boolean) As IScriptObject Implements IScriptObject.Clone
        Throw New NotImplementedException()
    End Function


End Class
