' Extends ProgressBar with two string dependency properties, ElementLabel and OperationLabel, that
' its default style can show beside the bar. The shared constructor makes WPF look up the theme
' style keyed by LabeledProgressbar instead of the inherited ProgressBar style, so the labels only
' appear if such a style exists.
Imports System.Windows
Imports System.Windows.Controls

Public Class LabeledProgressbar
	Inherits ProgressBar

	Public Shared ReadOnly ElementLabelProperty As DependencyProperty =
		DependencyProperty.Register(
			name:="ElementLabel",
			propertyType:=GetType(String),
			ownerType:=GetType(LabeledProgressbar),
			typeMetadata:=New PropertyMetadata(Nothing))

	Public Shared ReadOnly OperationLabelProperty As DependencyProperty =
		DependencyProperty.Register(
			name:="OperationLabel",
			propertyType:=GetType(String),
			ownerType:=GetType(LabeledProgressbar),
			typeMetadata:=New PropertyMetadata(Nothing))

	Shared Sub New()
		DefaultStyleKeyProperty.OverrideMetadata(
				forType:=GetType(LabeledProgressbar),
				typeMetadata:=New FrameworkPropertyMetadata(GetType(LabeledProgressbar)))
	End Sub

	Public Sub New()

	End Sub
	Public Property ElementLabel As String
		Get
			' GetValue returns Object, so the result is converted to String implicitly; an unset
			' label comes back as Nothing from the registered metadata.
			Return GetValue(ElementLabelProperty)
		End Get
		Set(ByVal value As String)
			SetValue(ElementLabelProperty, value)
		End Set
	End Property

	Public Property OperationLabel As String
		Get
			Return GetValue(OperationLabelProperty)
		End Get
		Set(ByVal value As String)
			SetValue(OperationLabelProperty, value)
		End Set
	End Property

End Class
