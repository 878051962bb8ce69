''' <summary>
''' Two enumerations: how much of a control is visible, and which sides get a border; module members
''' need no Enumerations qualifier.
''' </summary>
Public Enum ControlVisibility
	Hidden
	PartialWidthPartialHeight
	Full
	FullHeightPartialWidth
	FullWidthPartialHeight
End Enum

Public Module Enumerations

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

End Module
