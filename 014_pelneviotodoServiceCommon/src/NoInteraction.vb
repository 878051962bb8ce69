''' <summary>
''' An IUserInteraction that asks no one: it invokes the callback at once, on the caller's thread,
''' with the question's DefaultAnswer as the selected answer.
''' </summary>
Public Class NoInteraction
    Implements IUserInteraction

    Public Sub RelayUserMessage(message As IUserInteraction.Question, callback As IUserInteraction.InteractionCallbackDelegate) Implements IUserInteraction.RelayUserMessage
        callback.Invoke(New IUserInteraction.InteractionResult With {
                        .SelectedAnswer = message.DefaultAnswer
                        })
    End Sub

End Class
