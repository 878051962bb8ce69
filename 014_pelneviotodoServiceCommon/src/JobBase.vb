Imports pelnevio.Common.Utilities

''' <summary>
''' Base for a Job for cloud execution with defined input item <see cref="TSubject"/>, output result <see cref="TResult"/> and
''' <see cref="TJobDescription"/> as description model of one or more subjects to work on
''' </summary>
''' <typeparam name="TSubject"></typeparam>
''' <typeparam name="TResult"></typeparam>
''' <typeparam name="TJobDescription"></typeparam>
Public MustInherit Class JobBase(Of TSubject, TResult, TJobDescription As JobDescriptionBase(Of TSubject))
    Inherits AutoIdBase

    ''' <summary>
    ''' Describes the Job with its subjects
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property JobDescription As TJobDescription

    ''' <summary>
    ''' Callback Function for when a result is being recieved
    ''' </summary>
    ''' <returns></returns>
    Public Property CallbackAsync As Func(Of JobResult, Task)

    ''' <summary>
    ''' The description is kept by reference, and Subjects is read again on each run, so
    ''' subjects added or replaced afterwards are seen by the next execution.
    ''' </summary>
    Protected Sub New(jobDescription As TJobDescription)
        _JobDescription = jobDescription
    End Sub

    ''' <summary>
    ''' The Method to be executed singular once for each subject. Returns an awaitable task with output <see cref="TResult"/>
    ''' </summary>
    ''' <param name="input"></param>
    ''' <returns></returns>
    Public MustOverride Function SingleSubjectWork(input As TSubject) As Task(Of TResult)

    ''' <summary>
    ''' Default impmentatiion of Recieving a Result: Calls callback method as <seealso cref="CallbackAsync"/> 
    ''' </summary>
    ''' <param name="result"></param>
    Public Overridable Sub RecieveResult(result As JobResult)
        ' CallbackAsync must be set before any result arrives, otherwise invoking it throws.
        ' The returned task is not awaited here, so the loop goes on as soon as the callback
        ' hands back its task.
        CallbackAsync.Invoke(result)
    End Sub

    ''' <summary>
    ''' JobResult for processed Subject
    ''' </summary>
    Public Class JobResult
        Inherits JobResultBase(Of TResult)

        Public Sub New(iD As String, exception As Exception)
            MyBase.New(iD, exception)
        End Sub

        Public Sub New(iD As String, result As TResult)
            MyBase.New(iD, result)
        End Sub
    End Class

    ''' <summary>
    ''' Result of a Job Execution with potential Exceptions from the Execution itself and potentila Exceptions on 
    ''' Item Exceptio (with item-level assignment to <see cref="JobDescriptionBase(Of TSubject).JobSubject.ID"/>)
    ''' </summary>
    Public Class JobExecutionResult
        ''' <summary>
        ''' Both lists must be non-null. IsSuccess stays True only when both lists are empty. An
        ''' empty list leaves the matching property as an AggregateException with no inner
        ''' exceptions, never Nothing.
        ''' </summary>
        Public Sub New(itemExceptions As List(Of Exception), jobExceptions As List(Of Exception))
            If itemExceptions.Count > 0 Then
                _ItemExceptions = New AggregateException("There were Errors during Item Processing", itemExceptions)
                _IsSuccess = False
            End If

            If jobExceptions.Count > 0 Then
                _JobExceptions = New AggregateException("There were Errors during Execution", jobExceptions)
                _IsSuccess = False
            End If
        End Sub

        Public ReadOnly Property IsSuccess As Boolean = True
        Public ReadOnly Property ItemExceptions As AggregateException = New AggregateException()
        Public ReadOnly Property JobExceptions As AggregateException = New AggregateException()
    End Class

    ''' <summary>
    ''' Executes some work for all subjects in <see cref="JobDescription"/> with <see cref="SingleSubjectWork(TSubject)"/> 
    ''' and returns <see cref="JobExecutionResult"/>. This is asynchronous, recieve result in <see cref="CallbackAsync"/>
    ''' </summary>
    ''' <returns></returns>
    Public Async Function ExceuteAsync() As Task(Of JobExecutionResult)
        ' Dispatch Queries
        Dim jobExceptions As New List(Of Exception)
        Dim itemExceptions As New List(Of Exception)

        ' Subjects run one after another in enumeration order. Each subject's work is awaited
        ' before the next starts, and a failing subject does not stop the loop.
        For Each subj In JobDescription.Subjects
            Try
                Dim response As TResult = Await SingleSubjectWork(subj.Data)
                ' The callback has its own Try so that an exception it throws is not caught by
                ' the outer Catch and reported a second time as a failed result for the same
                ' subject.
                Try
                    RecieveResult(New JobResult(subj.ID, response))
                Catch ex As Exception
                    itemExceptions.Add(ex)
                End Try
            Catch ex As Exception
                jobExceptions.Add(ex)
                ' A failing subject still reaches the callback, as an error result carrying
                ' its ID.
                Try
                    RecieveResult(New JobResult(subj.ID, ex))
                Catch cbEx As Exception
                    itemExceptions.Add(cbEx)
                End Try
            End Try
        Next

        'Return Responses
        Return New JobExecutionResult(jobExceptions, itemExceptions)

    End Function

    ''' <summary>
    ''' As an IEumerableresult instead of defined callback <see cref="RecieveResult(JobResult)"/>
    ''' </summary>
    ''' <returns></returns>
    Public Async Function GetResultsAsync() As Task(Of IEnumerable(Of JobResult))
        ' Dispatch Queries
        Dim results As New List(Of JobResult)

        ' This is the same sequential loop as ExceuteAsync, but results are collected instead
        ' of passed to RecieveResult, so CallbackAsync is not needed. There is one result per
        ' subject, in order, and work failures become error results.
        For Each subj In JobDescription.Subjects
            Try
                Dim response As TResult = Await SingleSubjectWork(subj.Data)
                results.Add(New JobResult(subj.ID, response))
            Catch ex As Exception
                results.Add(New JobResult(subj.ID, ex))
            End Try
        Next

        'Return Responses
        Return results
    End Function

End Class
