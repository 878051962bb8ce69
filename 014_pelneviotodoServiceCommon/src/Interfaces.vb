' Declares the contracts around background task workers and general UI plumbing. The task
' delegates, work providers and result processors each come in a non-generic form and in a form
' typed by argument and result. Empty base interfaces let both forms be held under one type. The
' other contracts cover dynamic member access, self-typed grouping, hashing of task items, sort
' descriptions, commands with display text, access to a task manager, and Scriban text templating.
Imports pelnevio.todoService.Common.Enumerations
Public Delegate Sub TaskCompletedEventHandler(ByVal sender As TaskWorker, ByVal e As TaskCompletedEventArgs)
''' <summary>
''' This generic overload of the completion handler shares the name of the non-generic one and
''' receives a sender and event args typed by argument and result.
''' </summary>
Public Delegate Sub TaskCompletedEventHandler(Of TArgument, TResult)(ByVal sender As TaskWorker(Of TArgument, TResult), ByVal e As TaskCompletedEventArgs(Of TResult))
Public Delegate Sub TaskWorkEventHandler(ByVal sender As TaskWorker, e As TaskDoWorkEventArgs)
Public Delegate Sub TaskWorkEventHandler(Of TArgument, TResult)(ByVal sender As TaskWorker(Of TArgument, TResult), e As TaskDoWorkEventArgs(Of TArgument))

Public Interface IDynamicValueProvider
  Function TryGetMember(binder As Dynamic.GetMemberBinder, ByRef result As Object) As Boolean
  Function TrySetMember(binder As Dynamic.SetMemberBinder, value As Object) As Boolean
End Interface
''' <summary>
''' TView is constrained to the interface itself, so a parent group carries the same model and view
''' type parameters as its child.
''' </summary>
Public Interface IViewGroupable(Of TModel, TView As IViewGroupable(Of TModel, TView))

  Property ParentGroup As IViewGroupable(Of TModel, TView)

End Interface

Public Interface ITaskItem
  Function GetHash() As Integer
End Interface

''' <summary>
''' This empty marker lets generic and non-generic result processors be stored or passed as one
''' type.
''' </summary>
Public Interface ITaskResultProcessorBase
End Interface

Public Interface ITaskResultProcessor(Of TArgument, TResult)
  Inherits ITaskResultProcessorBase
  Sub ProcessResult(Job As TaskWorker(Of TArgument, TResult), ResultObject As TaskCompletedEventArgs(Of TResult))
End Interface
Public Interface ITaskResultProcessor
  Inherits ITaskResultProcessorBase
  Sub ProcessResult(Job As TaskWorker, ResultObject As TaskCompletedEventArgs)
End Interface

Public Interface ITaskWorkProviderBase
End Interface

Public Interface ITaskWorkProvider(Of TArgument, TResult)
  Inherits ITaskWorkProviderBase
  Sub LoadData(Task As TaskWorker(Of TArgument, TResult), e As TaskDoWorkEventArgs(Of TArgument))
End Interface

Public Interface ITaskWorkProvider
  Inherits ITaskWorkProviderBase
  Sub LoadData(Task As TaskWorker, e As TaskDoWorkEventArgs)
End Interface

Public Interface ISortDescriptionProvider
  ReadOnly Property SortDescriptions As ComponentModel.SortDescriptionCollection
End Interface

Public Interface IDescriptiveCommand
  Inherits System.Windows.Input.ICommand
  ReadOnly Property IconName As String
  ReadOnly Property Label As String
  ReadOnly Property Description As String
End Interface

Public Interface ITaskExecuter
  ReadOnly Property BackgroundLoader As TaskManager
End Interface

Public Interface ITextScriptable
  Inherits Scriban.Runtime.IScriptObject
  ''' <summary>
  ''' There are two overloads: one takes raw template text and the other an already parsed Scriban
  ''' template, and Options may be omitted in both.
  ''' </summary>
  Function RenderTextScript(textTemplate As String, Optional Options As ScriptOptions = Nothing) As String
  Function RenderTextScript(template As Scriban.Template, Optional Options As ScriptOptions = Nothing) As String
  ''' <summary>
  ''' Values that take precedence over the object's own members and the global AdditionalVariables
  ''' when ScriptOptions resolves a member.
  ''' </summary>
  ReadOnly Property AdditionalOverrides As IDictionary(Of String, Object)
End Interface
