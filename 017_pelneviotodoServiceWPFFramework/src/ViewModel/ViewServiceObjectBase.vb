Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.DataModel
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.ViewModel
Imports Newtonsoft.Json
Imports Scriban
Imports Scriban.Parsing
Imports Scriban.Runtime

Namespace ViewModel
    ''' <summary>
    ''' The common base of a record (ViewServiceObject) and of one sub-entry (ViewServiceSubObject). It holds
    ''' the record's data model, marks it dirty, renders Scriban text against the record's fields
    ''' (ITextScriptable) and answers back-reference queries.
    ''' </summary>
    Public MustInherit Class ViewServiceObjectBase
        Inherits ViewServiceModelBase(Of DefinitionObject)
        Implements ITextScriptable

        Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

        Public Sub New(displayContext As WorkspaceContext, definition As DefinitionObject, id As String, root As ViewServiceObject, desc As ViewModelDescriptorBase)
            MyBase.New(displayContext, definition, root, desc)
            _ID = id
        End Sub

        Private _Model As TodoObjectModel
        ''' <summary>
        ''' The record's data. A sub-entry has none of its own and reads its root's.
        ''' </summary>
        Public Property Model As TodoObjectModel
            Get
                If _Model Is Nothing AndAlso _RootObject IsNot Nothing AndAlso _RootObject IsNot Me Then Return _RootObject.Model
                Return _Model
            End Get
            Set(value As TodoObjectModel)
                _Model = value
            End Set
        End Property

        Public Sub SetDirty()
            IsDirty = True
        End Sub

        Public Sub ResetDisplayName()
            DisplayName.RefreshAsync()
        End Sub

        Public MustOverride Function GetRootContentGroup() As RootContentGroup

        ''' <summary>
        ''' The record as one choice of a filter list: its ID with its display name.
        ''' </summary>
        Public Function ToChoice() As DefinitionChoiceBase
            Return New DefinitionChoiceBasic With {.ChoiceValue = ID, .ChoiceText = If(DisplayName.Value?.ToString(), ID)}
        End Function

        Private ReadOnly _BackRefQueries As New Dictionary(Of String, ObservableValueBase)
        ''' <summary>
        ''' The records that refer to this one: query is "path@definition" (BackReferenceDescription.FullPath),
        ''' the records of that definition whose field at path holds this record's ID. The value is a
        ''' ComparableCollection of their views, compared by ID.
        ''' </summary>
        Public ReadOnly Property BackRefQuery(query As String) As ObservableValueBase
            Get
                Dim value As ObservableValueBase = Nothing
                If Not _BackRefQueries.TryGetValue(query, value) Then
                    value = New ObservableValueLambda(Of ComparableCollection(Of ViewServiceObject, String))(LoadBackReferencesAsync(query))
                    _BackRefQueries(query) = value
                End If
                Return value
            End Get
        End Property

        Private Async Function LoadBackReferencesAsync(query As String) As Task(Of ComparableCollection(Of ViewServiceObject, String))
            Dim at = query.LastIndexOf("@"c)
            Dim path = If(at < 0, query, query.Substring(0, at))
            Dim definition = If(at < 0, "", query.Substring(at + 1))
            ' The reference field holds this ID, alone or in a list; the store's expression formatter writes the query.
            Dim refersHere As New Syrenia.Expressions.Disjunction()
            refersHere.Items.Add(New Syrenia.Expressions.MatchFull() With {.Path = path, .TextValue = ID})
            refersHere.Items.Add(New Syrenia.Expressions.Contains() With {.Path = path, .TextValue = ID})
            Dim where As New Syrenia.Expressions.Conjunction()
            where.Items.Add(New Syrenia.Expressions.MatchDefinition() With {.TextValue = definition})
            where.Items.Add(refersHere)
            Dim docs = Await TodoServiceLocator.CustomerDB.LoadAllWhereAsync(where.ToString())
            Dim views = docs.Select(Function(d)
                                        Dim so = New ServiceModel.ServiceObject(DirectCast(TodoServiceLocator.ModelProvider.Definition, DefinitionWithItems).GetDefinitionByID(d.CurrentID.DefinitionID), TodoServiceLocator.ModelProvider)
                                        so.SetDoc(d)
                                        Return New ViewServiceObject(so, WorkspaceContext, Nothing)
                                    End Function).ToList()
            Return New ComparableCollection(Of ViewServiceObject, String)(Function(v, id) v.ID = id, views)
        End Function

#Region "ITextScriptable"
        Public ReadOnly Property AdditionalOverrides As IDictionary(Of String, Object) = New Dictionary(Of String, Object) Implements ITextScriptable.AdditionalOverrides

        ''' <summary>
        ''' On a parse or render error the error is logged and the template text comes back.
        ''' </summary>
        Public Function RenderTextScript(textTemplate As String, Optional Options As ScriptOptions = Nothing) As String Implements ITextScriptable.RenderTextScript
            Try
                Return RenderTextScript(Template.Parse(textTemplate), Options)
            Catch ex As Exception
                log.Error(ex, "Error while Rendering TextScript")
                Return textTemplate
            End Try
        End Function

        Public Function RenderTextScript(template As Template, Optional Options As ScriptOptions = Nothing) As String Implements ITextScriptable.RenderTextScript
            Try
                Dim context = New TemplateContext()
                If Options IsNot Nothing Then Options.Apply(context)
                Return ScriptOptions.PushAndRender(Me, context, template)
            Catch ex As Exception
                log.Error(ex, "Error while Rendering TextScript")
                Return template.ToText()
            End Try
        End Function

        Private ReadOnly _Variables As New Dictionary(Of String, Object)

        ''' <summary>
        ''' A template's name resolves to the options' variables and the record's overrides, then a
        ''' value set by the template, then the field of that ID.
        ''' </summary>
        Public Function TryGetValue(context As TemplateContext, span As SourceSpan, member As String, ByRef value As Object) As Boolean Implements IScriptObject.TryGetValue
            Dim options = ScriptOptions.FromTemplateContext(context)
            If options?.TryResolveMemberValue(member, value, Me) Then Return True
            If AdditionalOverrides.ContainsKey(member) Then
                value = AdditionalOverrides(member)
                Return True
            End If
            If _Variables.TryGetValue(member, value) Then Return True
            Dim prop = GetChild(Of ViewServiceProperty)("." & member)
            If prop IsNot Nothing AndAlso prop.ServiceValue IsNot Nothing Then
                value = options.Escape(prop.ServiceValue.Value)
                Return True
            End If
            ' Only a value the record holds: other names stay free for Scriban's own functions.
            Try
                If Model IsNot Nothing AndAlso Not Model.IsNull(member) Then
                    value = options.Escape(Model(member))
                    Return True
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        Private ReadOnly Property ScriptCount As Integer Implements IScriptObject.Count
            Get
                Return _Variables.Count
            End Get
        End Property

        Public Property IsScriptReadOnly As Boolean Implements IScriptObject.IsReadOnly

        Public Function GetMembers() As IEnumerable(Of String) Implements IScriptObject.GetMembers
            Return _Variables.Keys.Concat(AdditionalOverrides.Keys)
        End Function

        Public Function Contains(member As String) As Boolean Implements IScriptObject.Contains
            Return _Variables.ContainsKey(member) OrElse AdditionalOverrides.ContainsKey(member) OrElse GetChild(Of ViewServiceProperty)("." & member) IsNot Nothing
        End Function

        Public Function CanWrite(member As String) As Boolean Implements IScriptObject.CanWrite
            Return True
        End Function

        ''' <summary>
        ''' Values set by a template stay in the template's reach and never reach the record.
        ''' </summary>
        Public Function TrySetValue(context As TemplateContext, span As SourceSpan, member As String, value As Object, [readOnly] As Boolean) As Boolean Implements IScriptObject.TrySetValue
            _Variables(member) = value
            Return True
        End Function

        Public Function Remove(member As String) As Boolean Implements IScriptObject.Remove
            Return _Variables.Remove(member)
        End Function

        Public Sub SetReadOnly(member As String, [readOnly] As Boolean) Implements IScriptObject.SetReadOnly
        End Sub

        Private Function CloneScriptObject(deep As Boolean) As IScriptObject Implements IScriptObject.Clone
            Return Me
        End Function
#End Region

    End Class
End Namespace
