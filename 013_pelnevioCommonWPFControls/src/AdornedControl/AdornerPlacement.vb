' Two placement choices for an adorner relative to its element: inside or outside.
Namespace AdornedControl

	Public Enum AdornerPlacement
		Inside
		Outside
	End Enum

End Namespace
