' User control that exposes, as a read-only property, the checklist item collection held by its
' PART_ProgressBar element.
Imports System.Windows.Controls
Imports pelnevio.Common.WPFControls.ChecklistProgressbar

''' <summary>
''' Interaction logic for ChecklistProgressbarControl.xaml
''' </summary>
Partial Public Class ChecklistProgressbarControl
    Inherits UserControl

    Public ReadOnly Property Items As ChecklistItemCollection
        Get
            Return PART_ProgressBar.ChecklistItems
        End Get
    End Property

End Class
