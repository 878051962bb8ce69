''' <summary>
''' States a value can have relative to a threshold; Undefinded is zero, the default.
''' </summary>
Public Enum ThresholdStates
	Undefinded
	Sweetspot
	BelowThreshold
	AboveThreshold
End Enum
