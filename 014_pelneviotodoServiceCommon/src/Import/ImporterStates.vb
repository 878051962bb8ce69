' States of an importer: undefined, idle, file not found, or done reading.
Namespace Import

Public Enum ImporterStates
  Undefined
  Idle
  FileNotFound
  DoneReading
End Enum

End Namespace
