' Contracts for drag sources, drop targets and an internal message receiver, plus combinable
' interaction flags.
Namespace Extensions

	Public Interface IDragSource
		Sub StartDrag(i As DragInfo)
	End Interface

	Public Interface IDropTarget
		Sub DragOver(DropInfo As DropInfo)
		Sub Drop(DropInfo As DropInfo)
		ReadOnly Property DropAdornerType As Type
	End Interface

	Friend Interface IInteractionHandler
		Sub RecieveMessage(message As Interaction.InteractionMessage)
	End Interface

	''' <summary>
	''' Values are distinct bits, so they combine with Or; IsDragSource Or IsDropTarget gives 6.
	''' </summary>
	<Flags>
	Public Enum Interactions
		IsHighlightable = 1
		IsDragSource = 2
		IsDropTarget = 4
		IsClickable = 8
		IsDoubleClickable = 16
	End Enum

End Namespace
