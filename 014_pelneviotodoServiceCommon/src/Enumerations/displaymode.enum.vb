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
  ''' <summary>
  ''' The view is used to enter filter values rather than to edit an object.
  ''' </summary>
  Filter
End Enum
End Namespace
