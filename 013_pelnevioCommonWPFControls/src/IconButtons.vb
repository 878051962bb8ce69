' Defines an icon control carrying an attached IconName, and a picture button that extends
' IconButton with a layout choice. The button also takes IconName, IconVisibility and a group-item
' width from ButtonWithIcon through AddOwner. Each class's static constructor points its default
' style key at its own type, so its look comes from a theme style keyed by that type. Changes to
' the group-item width are copied straight into the button's Width.
Imports System.Windows

Public Class Icon
    Inherits System.Windows.Controls.Control

    Shared Sub New()
        ' Makes the theme style keyed by Icon apply to this control.
        DefaultStyleKeyProperty.OverrideMetadata(GetType(Icon), New FrameworkPropertyMetadata(GetType(Icon)))
    End Sub

    ''' <summary>
    ''' Both accessors reject a null element with ArgumentNullException.
    ''' </summary>
    Public Shared Function GetIconName(element As DependencyObject) As String
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        Return CStr(element.GetValue(IconNameProperty))
    End Function

    Public Shared Sub SetIconName(element As DependencyObject, value As String)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(IconNameProperty, value)
    End Sub

    ''' <summary>
    ''' Because the property is attached, any element can carry an icon name; reading it when unset
    ''' returns Nothing.
    ''' </summary>
    Public Shared ReadOnly IconNameProperty As DependencyProperty =
        DependencyProperty.RegisterAttached(
            "IconName",
            GetType(String),
            GetType(Icon), New PropertyMetadata(Nothing))

End Class

Public Class PictureButton
    Inherits IconButton

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(PictureButton), New FrameworkPropertyMetadata(GetType(PictureButton)))
    End Sub

    Public Property ButtonLayout As ButtonLayouts
        Get
            Return CType(GetValue(ButtonLayoutProperty), ButtonLayouts)
        End Get
        Set(value As ButtonLayouts)
            SetValue(ButtonLayoutProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' New buttons start in the Vertical layout.
    ''' </summary>
    Public Shared ReadOnly ButtonLayoutProperty As DependencyProperty =
        DependencyProperty.Register("ButtonLayout", GetType(ButtonLayouts), GetType(PictureButton), New PropertyMetadata(ButtonLayouts.Vertical))

    Public Enum ButtonLayouts
        Vertical = 0
        Square = 1
    End Enum

    ''' <summary>
    ''' AddOwner reuses ButtonWithIcon's property identifier, so this field and
    ''' ButtonWithIcon.IconNameProperty address the same value.
    ''' </summary>
    Public Shared ReadOnly IconNameProperty As DependencyProperty = ButtonWithIcon.IconNameProperty.AddOwner(GetType(PictureButton))
    Public Property IconName As String
        Get
            Return CStr(GetValue(IconNameProperty))
        End Get
        Set(value As String)
            SetValue(IconNameProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IconVisibilityProperty As DependencyProperty = ButtonWithIcon.IconVisibilityProperty.AddOwner(GetType(PictureButton))
    Public Property IconVisibility As Visibility
        Get
            Return CType(GetValue(IconVisibilityProperty), Visibility)
        End Get
        Set(value As Visibility)
            SetValue(IconVisibilityProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Width of the button in a button group (DynamicSize).
    ''' </summary>
    Public Shared ReadOnly ButtonGroupItemWidthProperty As DependencyProperty = ButtonWithIcon.ButtonGroupItemWidthProperty.AddOwner(GetType(PictureButton), New PropertyMetadata(Double.NaN, AddressOf OnButtonGroupItemWidthChanged))
    Public Property ButtonGroupItemWidth As Double
        Get
            Return CDbl(GetValue(ButtonGroupItemWidthProperty))
        End Get
        Set(value As Double)
            SetValue(ButtonGroupItemWidthProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Runs only when the value changes away from the NaN default. Assigning NaN again sets Width
    ''' to NaN, which WPF treats as automatic sizing.
    ''' </summary>
    Private Shared Sub OnButtonGroupItemWidthChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        DirectCast(d, PictureButton).Width = CDbl(e.NewValue)
    End Sub
End Class
