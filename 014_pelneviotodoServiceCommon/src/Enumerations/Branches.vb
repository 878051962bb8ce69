' Branch enums where Stable is 1 in Branches but 0 in ReleaseBranches, so numeric casts between
' them shift by one.
Namespace Enumerations
Public Enum Branches
  Undefined
  Stable
  Beta
  Development
  Debug
End Enum
Public Enum ReleaseBranches
  Stable
  Beta
  Development
End Enum
End Namespace
