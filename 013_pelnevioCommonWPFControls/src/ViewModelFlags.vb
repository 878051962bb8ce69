''' <summary>
''' Combinable Long bit flags for view-model state; for example, Selected Or Draft gives 136.
''' </summary>
<Flags>
Public Enum ViewModelFlags As Long
	None = 0
	[ReadOnly] = 1
	Updating = 2
	Saving = 4
	Selected = 8
	UserHighlighted = 16
	SearchHighlighted = 32
	Conflict = 64
	Draft = 128
	Archive = 256
End Enum
