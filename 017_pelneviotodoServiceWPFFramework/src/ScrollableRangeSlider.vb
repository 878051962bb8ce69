' Moves a range slider's whole selected range one TickFrequency step per wheel notch while keeping
' its width. Up moves it higher and down moves it lower.
Imports Xceed.Wpf.Toolkit
Imports System.Windows.Input

Public Class ScrollableRangeSlider
    Inherits Xceed.Wpf.Toolkit.RangeSlider

	Private Sub ScrollableRangeSlider_MouseWheel(sender As Object, e As MouseWheelEventArgs) Handles MyBase.MouseWheel
		If e.Delta > 0 Then
			' The range only moves if it fits a full step. For example, with Maximum 100,
			' TickFrequency 10 and HigherValue 95, the range stays put.
			If HigherValue <= Maximum - TickFrequency Then
				LowerValue += TickFrequency
				HigherValue += TickFrequency
			End If
		ElseIf e.Delta < 0 Then
			If LowerValue >= Minimum + TickFrequency Then
				LowerValue -= TickFrequency
				HigherValue -= TickFrequency
			End If
		End If
	End Sub
End Class
