' A content control that carries a ToolCollection.ToolContainer and a title as dependency
' properties its style can bind to; neither has a change callback, so setting them only stores
' values.
Imports System.Windows
Imports System.Windows.Controls

Public Class ToolPresenter
    Inherits ContentControl

    Public Property PresentedTool As ToolCollection.ToolContainer
        Get
            Return GetValue(PresentedToolProperty)
        End Get
        Set(value As ToolCollection.ToolContainer)
            SetValue(PresentedToolProperty, value)
        End Set
    End Property
    Public Shared ReadOnly PresentedToolProperty As DependencyProperty = DependencyProperty.Register("PresentedTool", GetType(ToolCollection.ToolContainer), GetType(ToolPresenter), New PropertyMetadata(Nothing))

    Public Property Title As String
        Get
            Return GetValue(TitleProperty)
        End Get
        Set(value As String)
            SetValue(TitleProperty, value)
        End Set
    End Property
    Public Shared ReadOnly TitleProperty As DependencyProperty = DependencyProperty.Register("Title", GetType(String), GetType(ToolPresenter), New PropertyMetadata(Nothing))

    Shared Sub New()
        ' Points the default style key at this type so WPF looks up a style for ToolPresenter
        ' rather than using ContentControl's.
        DefaultStyleKeyProperty.OverrideMetadata(GetType(ToolPresenter), New FrameworkPropertyMetadata(GetType(ToolPresenter)))
    End Sub
End Class
