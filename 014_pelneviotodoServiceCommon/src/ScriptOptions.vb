Imports Scriban
Imports Scriban.Runtime
Imports pelnevio.Common.Logging

''' <summary>
''' Globally accessible script options added to a <see cref="Scriban.TemplateContext"/>
''' </summary>
Public Class ScriptOptions

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

    Public Shared Function PushAndRender(pushThis As IScriptObject, toThisContext As TemplateContext, andRenderThisTemplate As Template) As String
        ' The helper functions are imported into the data object itself, so templates reach
        ' them as globals next to the data members.
        pushThis.Import(GetType(ScribanFunctions))
        toThisContext.PushGlobal(pushThis)
        Return andRenderThisTemplate.Render(toThisContext)
    End Function

    Public Shared Function PushAndRenderAsync(pushThis As IScriptObject, toThisContext As TemplateContext, andRenderThisTemplate As Template) As ValueTask(Of String)
        pushThis.Import(GetType(ScribanFunctions))
        toThisContext.PushGlobal(pushThis)
        Return andRenderThisTemplate.RenderAsync(toThisContext)
    End Function

    Public EscapeForXML As Boolean = False

    ''' <summary>
    ''' A value as a template reads it: with EscapeForXML, a text has XML's special characters
    ''' escaped ("A & B" becomes "A &amp; B"); other values come back unchanged.
    ''' </summary>
    Public Function Escape(value As Object) As Object
        If EscapeForXML AndAlso TypeOf value Is String Then Return System.Security.SecurityElement.Escape(value)
        Return value
    End Function

    ''' <summary>
    ''' Additional variables to attach to the context and make accessible to scribian
    ''' </summary>
    Public AdditionalVariables As Dictionary(Of String, Object)

    ''' <summary>
    ''' Adds the ScriptOptions from this obejct to given Scriban.TemplateContext
    ''' </summary>
    ''' <param name="context"></param>
    Sub Apply(context As TemplateContext)
        ' Stores this instance by reference and replaces any options already stored under
        ' OPTIONSKEY, so later changes to this object are seen through the context.
        context.Tags(OPTIONSKEY) = Me
    End Sub

    ''' <summary>
    ''' Reads added <see cref="ScriptOptions"/> from a given Scriban.TemplateContext
    ''' If no ScriptOptions are found, returns a new ScriptOptions awith default values
    ''' </summary>
    ''' <param name="context"></param>
    ''' <returns></returns>
    Public Shared Function FromTemplateContext(context As TemplateContext) As ScriptOptions
        ' A null context or a missing tag yields default options. A tag holding some other
        ' type yields Nothing, not defaults.
        If Not context Is Nothing AndAlso context.Tags.ContainsKey(OPTIONSKEY) Then
            Return TryCast(context.Tags(OPTIONSKEY), ScriptOptions)
        Else
            Return New ScriptOptions()
        End If
    End Function

    ''' <summary>
    ''' Resolves the value for a given variablename, e.g. for Visibility conditions
    ''' Looks in AditionalOverrides of the <see cref="ITextScriptable"/> to be processed
    ''' and in global <see cref="AdditionalVariables"/>
    ''' </summary>
    ''' <param name="member"></param>
    ''' <param name="value"></param>
    ''' <returns></returns>
    Public Function TryResolveMemberValue(member As String, ByRef value As Object, Optional subject As ITextScriptable = Nothing) As Boolean
        ' Subject overrides take precedence over the global AdditionalVariables. When False is
        ' returned, value is left unchanged.
        If Not subject Is Nothing AndAlso subject.AdditionalOverrides.ContainsKey(member) Then
            value = subject.AdditionalOverrides(member)
            Return True
        ElseIf Not Me.AdditionalVariables Is Nothing AndAlso Me.AdditionalVariables.ContainsKey(member) Then
            value = Me.AdditionalVariables(member)
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The Key used to access the ScriptOptions object from <see cref="Scriban.TemplateContext"/> instance
    ''' </summary>
    Public Const OPTIONSKEY As String = "_ScriptOptions"

End Class
