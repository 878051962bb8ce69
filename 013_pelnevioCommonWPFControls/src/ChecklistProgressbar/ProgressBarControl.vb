' Creates its checklist collection on first access, bound to this bar, and returns that same
' instance afterwards.
Imports System.Windows.Controls

Namespace ChecklistProgressbar
Public Class ProgressBarControl
    Inherits ProgressBar

    Private _ChecklistItems As ChecklistItemCollection

    Public ReadOnly Property ChecklistItems As ChecklistItemCollection
        Get
            If _ChecklistItems Is Nothing Then _ChecklistItems = New ChecklistItemCollection(Me)
            Return _ChecklistItems
        End Get
    End Property
End Class
End Namespace
