' A lookless control: its static constructor points the default style key at its own type, so its
' theme style provides the visuals.
Imports System.Windows
Imports System.Windows.Controls

Public Class RootServiceObjectView
    Inherits Control

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(RootServiceObjectView), New FrameworkPropertyMetadata(GetType(RootServiceObjectView)))

    End Sub

End Class
