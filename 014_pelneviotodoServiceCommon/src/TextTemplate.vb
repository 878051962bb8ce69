' Renders Scriban templates against InstantScriptable, a string-keyed dictionary that also acts as
' a Scriban script object, so its entries become template variables. RenderTextScript parses the
' text, builds a fresh TemplateContext, applies any ScriptOptions to it, and passes the object,
' context and template to ScriptOptions.PushAndRender. When a template reads a member, the
' ScriptOptions bound to the context are asked first, and the dictionary is the fallback. Test
' fills sample values, including a list of child objects, and renders a template against them.
Imports pelnevio.Common.Logging
Imports sXMLDocumentNamespace
Imports Scriban
Imports Scriban.Parsing
Imports Scriban.Runtime
Imports System.Reflection

Public Class TextTemplate

    ''' <summary>
    ''' Uses a fresh context with no options applied. The list entry holds child objects that each
    ''' have a "name" key, so a template can loop over them.
    ''' </summary>
    Public Shared Function Test(templ As String) As String
        Dim parsedTemplate As Template = Template.Parse(templ)
        Dim ctx As TemplateContext = New TemplateContext()
        Dim script As InstantScriptable = New InstantScriptable()

        script("name") = "Erika Beispiel"
        script("nr") = 6
        script("datum") = Date.Now.Date
        script("kinder") = New List(Of InstantScriptable)()

        For Each k In {"Anna", "Ben", "Carla"}
            Dim kind As InstantScriptable = New InstantScriptable()
            kind("name") = k
            DirectCast(script("kinder"), List(Of InstantScriptable)).Add(kind)
        Next

        Return ScriptOptions.PushAndRender(script, ctx, parsedTemplate)
    End Function

    Public Class InstantScriptable
        Inherits Dictionary(Of String, Object)
        Implements ITextScriptable

        ''' <summary>
        ''' Created on first read and shared afterwards.
        ''' </summary>
        Private Shared _Singleton As InstantScriptable
        Private Shared ReadOnly log As pelnevio.Common.Logging.LogService = New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger())

        Public Shared ReadOnly Property Singleton As InstantScriptable
            Get
                If _Singleton Is Nothing Then
                    _Singleton = New InstantScriptable()
                End If

                Return _Singleton
            End Get
        End Property

        Public ReadOnly Property AdditionalOverrides As IDictionary(Of String, Object) = New Dictionary(Of String, Object) Implements ITextScriptable.AdditionalOverrides

        ''' <summary>
        ''' If parsing or rendering fails, the error is logged and the template text comes back
        ''' unrendered, so the caller always gets a string.
        ''' </summary>
        Public Function RenderTextScript(textTemplate As String, Optional Options As ScriptOptions = Nothing) As String Implements ITextScriptable.RenderTextScript
            Try
                Dim parsedTemplate As Template = Template.Parse(textTemplate)
                Return RenderTextScript(parsedTemplate, Options)

            Catch ex As Exception
                log.[Error](ex, "Error while Rendering TextScript")
                Return textTemplate
            End Try
        End Function

        ''' <summary>
        ''' Each call gets its own TemplateContext, so options applied for one render do not carry
        ''' over to the next. On failure it returns the template's source text.
        ''' </summary>
        Public Function RenderTextScript(template As Template, Optional Options As ScriptOptions = Nothing) As String Implements ITextScriptable.RenderTextScript
            Try
                Dim ctx As TemplateContext = New TemplateContext()

                If Options IsNot Nothing Then
                    Options.Apply(ctx)
                End If

                Return ScriptOptions.PushAndRender(Me, ctx, template)

            Catch ex As Exception
                log.[Error](ex, "Error while Rendering TextScript")
                Return template.ToText()
            End Try
        End Function

#Region "IScriptable"
        ''' <summary>
        ''' Implemented as a private, explicitly named member so it does not clash with the
        ''' dictionary's own Count.
        ''' </summary>
        Private ReadOnly Property ScriptObjectCount As Integer Implements IScriptObject.Count
            Get
                Return Keys.Count
            End Get
        End Property

        ''' <summary>
        ''' Always reports True to Scriban, and any assignment is discarded.
        ''' </summary>
        Public Shadows Property IsReadOnly As Boolean Implements IScriptObject.IsReadOnly
            Get
                Return True
            End Get
            Set(value As Boolean)

            End Set
        End Property

        ''' <summary>
        ''' Writes regardless of the readOnly flag, adding or overwriting the key, so assignments
        ''' made inside a template change this dictionary.
        ''' </summary>
        Public Function TrySetValue(context As TemplateContext, span As SourceSpan, member As String, value As Object, [readOnly] As Boolean) As Boolean Implements IScriptObject.TrySetValue
            Me(member) = value
            Return True
        End Function

        Public Sub SetReadOnly(member As String, [readOnly] As Boolean) Implements IScriptObject.SetReadOnly
            Throw New NotImplementedException()
        End Sub

        Public Function GetMembers() As IEnumerable(Of String) Implements IScriptObject.GetMembers
            Return Keys
        End Function

        Public Function Contains(member As String) As Boolean Implements IScriptObject.Contains
            Return ContainsKey(member)
        End Function

        ''' <summary>
        ''' The resolver in the context's options gets the first try, so it can override a
        ''' dictionary entry with the same name. Names neither of them knows return False.
        ''' </summary>
        Public Function TryGetValue(context As TemplateContext, span As SourceSpan, member As String, ByRef value As Object) As Boolean Implements IScriptObject.TryGetValue
            If ScriptOptions.FromTemplateContext(context).TryResolveMemberValue(member, value, Me) Then
                Return True

            ElseIf ContainsKey(member) Then
                value = Me(member)
                Return True

            Else
                Return False
            End If

        End Function

        Public Function CanWrite(member As String) As Boolean Implements IScriptObject.CanWrite
            Return True
        End Function

        Public Function Clone(deep As Boolean) As IScriptObject Implements IScriptObject.Clone
            Throw New NotImplementedException()
        End Function

        Private Function ScriptObjectRemove(member As String) As Boolean Implements IScriptObject.Remove
            Return Remove(member)
        End Function
#End Region

    End Class

End Class
