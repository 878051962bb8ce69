''' <summary>
''' Requests confirmation of a subject and delivers confirmed, denied or canceled through a callback
''' instead of a return value.
''' </summary>
Public Interface IConfirmer
  Delegate Sub ConfirmationCallback(result As Confirmations)

  Sub GetConfirmation(subject As Object, callback As ConfirmationCallback)

  Enum Confirmations
    Confirmed
    Denied
    ActionCanceled
  End Enum
End Interface
