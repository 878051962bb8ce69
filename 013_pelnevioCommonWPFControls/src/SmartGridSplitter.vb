' GridSplitter subclass that adds dependency properties mirroring those of SplitPanelBase, so a
' template can bind them: content to show for a collapsed header or content pane, the collapse
' state and the orientation. Its static constructor registers this type's default style.
Imports pelnevio.Common.Enums
Imports System.Windows

Public Class SmartGridSplitter
    Inherits Controls.GridSplitter

    ''' <summary>
    ''' Object-typed, so it takes text, an element or a data object; default Nothing.
    ''' </summary>
    Public Property HeaderCollapsedContent As Object
        Get
            Return GetValue(HeaderCollapsedContentProperty)
        End Get
        Set(value As Object)
            SetValue(HeaderCollapsedContentProperty, value)
        End Set
    End Property
    Public Shared ReadOnly HeaderCollapsedContentProperty As DependencyProperty =
        DependencyProperty.Register("HeaderCollapsedContent", GetType(Object), GetType(SmartGridSplitter), New PropertyMetadata(Nothing))

    Public Property ContentCollapsedContent As Object
        Get
            Return GetValue(ContentCollapsedContentProperty)
        End Get
        Set(value As Object)
            SetValue(ContentCollapsedContentProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ContentCollapsedContentProperty As DependencyProperty =
        DependencyProperty.Register("ContentCollapsedContent", GetType(Object), GetType(SmartGridSplitter), New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Typed with SplitPanelBase's enum so it can be bound directly to a panel's CollapseState.
    ''' </summary>
    Public Property CollapseState As SplitPanelBase.CollapseStates
        Get
            ' GetValue returns Object; the unconverted return relies on Option Strict being off.
            Return GetValue(CollapseStateProperty)
        End Get
        Set(value As SplitPanelBase.CollapseStates)
            SetValue(CollapseStateProperty, value)
        End Set
    End Property
    Public Shared ReadOnly CollapseStateProperty As DependencyProperty =
        DependencyProperty.Register("CollapseState", GetType(SplitPanelBase.CollapseStates), GetType(SmartGridSplitter), New PropertyMetadata(Nothing))

    Public Property IsHorizontal As Boolean
        Get
            Return GetValue(IsHorizontalProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsHorizontalProperty, value)
        End Set
    End Property
    Public Shared ReadOnly IsHorizontalProperty As DependencyProperty =
        DependencyProperty.Register("IsHorizontal", GetType(Boolean), GetType(SmartGridSplitter), New PropertyMetadata(Nothing))


    Shared Sub New()
        ' Without this override WPF would apply the plain GridSplitter style instead of a style
        ' keyed on this type.
        DefaultStyleKeyProperty.OverrideMetadata(GetType(SmartGridSplitter), New FrameworkPropertyMetadata(GetType(SmartGridSplitter)))
    End Sub

End Class
