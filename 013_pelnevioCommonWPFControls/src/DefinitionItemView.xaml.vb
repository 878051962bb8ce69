' Code-behind for a XAML view. It exposes two bindable icon-name strings and two header text
' styling values for the view's markup to use.
Imports System.Windows

Public Class DefinitionItemView


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' IconName and OverlayName are dependency properties that default to Nothing, so they can be
    ''' targets of bindings, styles and triggers.
    ''' </summary>
    Public Shared ReadOnly IconNameProperty As DependencyProperty =
        DependencyProperty.Register("IconName", GetType(String), GetType(DefinitionItemView), New PropertyMetadata(Nothing))

    Public Property IconName As String
        Get
            Return GetValue(IconNameProperty)
        End Get
        Set(value As String)
            SetValue(IconNameProperty, value)
        End Set
    End Property

    Public Shared ReadOnly OverlayNameProperty As DependencyProperty =
        DependencyProperty.Register("OverlayName", GetType(String), GetType(DefinitionItemView), New PropertyMetadata(Nothing))

    Public Property OverlayName As String
        Get
            Return GetValue(OverlayNameProperty)
        End Get
        Set(value As String)
            SetValue(OverlayNameProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' HeaderFontWeight and HeaderFontStyle are plain auto-properties rather than dependency
    ''' properties. They raise no change notification and cannot be binding targets.
    ''' </summary>
    Public Property HeaderFontWeight As FontWeight
    Public Property HeaderFontStyle As FontStyle

End Class
