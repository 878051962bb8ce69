Imports pelnevio.todoService.Common.IUserInteraction.InteractionResult

''' <summary>
''' Is the interface for the user interaction. It should provide a deriving class to pass a question to the user
''' </summary>
Public Interface IUserInteraction
  Sub RelayUserMessage(message As Question, callback As InteractionCallbackDelegate)

  Class Question
    Inherits InteractionBase
    ''' <summary>
    ''' Defines the callback to be called when the user selected an answer
    ''' </summary>
    Public Callback As InteractionCallbackDelegate

    Private _Answers As List(Of Answer)

    Public ReadOnly Property Answers As List(Of Answer)
      Get
        ' Created on first access, so Answers never returns Nothing.
        If _Answers Is Nothing Then _Answers = New List(Of Answer)

        Return _Answers
      End Get
    End Property
    ''' <summary>
    ''' Returns the first answer marked as default or Nothing if none is so marked
    ''' </summary>
    Public ReadOnly Property DefaultAnswer As Answer
      Get
        Return Answers.Find(Function(a) a.IsDefault)
      End Get
    End Property
    ''' <summary>
    ''' Adds a response to the question
    ''' </summary>
    ''' <param name="text">The answer text to be displayed by the UI</param>
    Public Sub AddAnswer(text As String)
      ' The constructor reads the answer count before the Add below, so IDs follow insertion
      ' order: 0, 1, 2.
      Dim ans As New Answer(Me) With {.Title = text}
      ' Only the first answer added becomes the default; later answers keep IsDefault False.
      If Answers.Count = 0 Then
        ans.IsDefault = True
      End If

      Answers.Add(ans)
    End Sub

    ''' <summary>
    ''' Generates a question with the provided arguments
    ''' </summary>
    ''' <param name="questionText">Text to be displayed as the question</param>
    ''' <param name="callback">Callback to be called when the user selected an answer</param>
    ''' <param name="answers">Array of strings containing the answer options for the user</param>
    Public Shared Function GetQuestion(questionText As String, callback As InteractionCallbackDelegate, ParamArray answers() As String) As Question
      ' Title and icon are fixed here; questionText goes into Description.
      Dim q As New Question With {.Description = questionText, .Title = "Frage", .IconName = "help-circle", .Callback = callback}
      ' Answers get IDs in array order; with no answers, DefaultAnswer is Nothing.
      For Each a As String In answers
        q.AddAnswer(a)
      Next
      Return q
    End Function

    ''' <summary>
    ''' Represents an answer with a unique ID within the context of the question
    ''' </summary>
    Public Class Answer
      Inherits InteractionBase

      Public IsDefault As Boolean = False
      Private _ID As Integer
      ''' <summary>
      ''' Represents an answer ID that is unique within the Question context
      ''' </summary>
      Public ReadOnly Property ID As Integer
        Get
          Return _ID
        End Get
      End Property

      Public Sub New(question As Question)

        ' The ID is the answer count at construction time, so it stays unique only if each answer
        ' is added straight after it is created and none are removed.
        _ID = question.Answers.Count
      End Sub

    End Class
  End Class

  ''' <summary>
  ''' Represents the result of a single interaction
  ''' </summary>
  Class InteractionResult
    Public SelectedAnswer As Question.Answer
    ''' <summary>
    ''' Source describes the Original result source
    ''' </summary>
    Public Source As ResultSources = ResultSources.None
    ''' <summary>
    ''' Represents the result source
    ''' </summary>
    Public Enum ResultSources
      None
      UserInteraction
      Timeout
    End Enum


  End Class

  ''' <summary>
  ''' Receives the outcome of the interaction, including which answer was selected.
  ''' </summary>
  Delegate Sub InteractionCallbackDelegate(result As InteractionResult)
End Interface
