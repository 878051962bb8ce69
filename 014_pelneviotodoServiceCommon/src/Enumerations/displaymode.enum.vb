Namespace Enumerations
Public Enum DisplayModes
  ''' <summary>
  ''' Auto is 0, so a display mode that was never set reads as Auto.
  ''' </summary>
  Auto
  Create
  View
  Edit
  Audit
  Print
End Enum
End Namespace
