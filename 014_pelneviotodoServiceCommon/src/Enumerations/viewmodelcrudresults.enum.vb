' Outcomes of a view-model operation such as a save, telling errors that will be retried from
' final ones.
Namespace Enumerations
Public Enum ViewModelCRUDResults
  Undefined
  Successful
  ErrorWillRetry
  Aborted
  ErrorNoRetry
End Enum
End Namespace
