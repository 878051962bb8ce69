' Tab control subclass that only redirects default style lookup to its own type key.
Imports Xceed.Wpf.Toolkit
Imports System.Windows

Public Class MaterialWizard
    Inherits MaterialTabControl

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(
            forType:=GetType(MaterialWizard),
            typeMetadata:=New FrameworkPropertyMetadata(GetType(MaterialWizard)))
    End Sub
End Class
