' Enumerates border placements: single edges, corner pairs, top with both sides, none, or
' undefined.
Namespace Enumerations
Public Enum Borderings
  RightOnly

  LeftOnly
  BottomOnly
  TopOnly
  TopLeft
  TopRight
  BottomLeft
  BottomRight
  NoBordering
  TopLeftRight
  Undefined
End Enum
End Namespace
