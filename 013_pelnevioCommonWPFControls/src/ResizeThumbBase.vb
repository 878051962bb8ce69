' Thumb that connects itself to a ResizeHelper: setting ResizeHelper stores this thumb in the
' helper's Thumb property, and the helper's ResizeTarget property is bound one-way to whatever
' element ResizeTarget holds. The binding is made by whichever of the two properties is set
' second, so they may be set in either order. ResizeThumbVer and ResizeThumbHor differ only in the
' default style they look up.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data


Public Class ResizeThumbBase
    Inherits Thumb

    Public Shared ReadOnly ResizeHelperProperty As DependencyProperty = DependencyProperty.Register("ResizeHelper", GetType(ResizeHelper), GetType(ResizeThumbBase), New PropertyMetadata(AddressOf ResizeHelperChanged))
    Public Shared ReadOnly ResizeTargetProperty As DependencyProperty = DependencyProperty.Register("ResizeTarget", GetType(FrameworkElement), GetType(ResizeThumbBase), New PropertyMetadata(AddressOf ResizeTargetChanged))

    Public Sub New()

    End Sub

    Public Property ResizeHelper As ResizeHelper
        Get
            Return GetValue(ResizeHelperProperty)
        End Get
        Set(value As ResizeHelper)
            SetValue(ResizeHelperProperty, value)
        End Set
    End Property

    Public Property ResizeTarget As FrameworkElement
        Get
            Return GetValue(ResizeTargetProperty)
        End Get
        Set(value As FrameworkElement)
            SetValue(ResizeTargetProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Binds only when a helper is already present; otherwise ResizeHelperChanged makes the binding
    ''' once a helper is set.
    ''' </summary>
    Private Shared Sub ResizeTargetChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim OwnerResizeHelper = TryCast(d.GetValue(ResizeHelperProperty), ResizeHelper)

        If OwnerResizeHelper IsNot Nothing Then
            BindSourceToProperty(d.GetValue(ResizeTargetProperty), OwnerResizeHelper, ResizeHelper.ResizeTargetProperty)

        End If
    End Sub

    ''' <summary>
    ''' A Binding with a Source and no Path yields the source object itself, so the helper's
    ''' property receives the element rather than one of its properties. Setting it replaces any
    ''' earlier binding on that property.
    ''' </summary>
    Private Shared Sub BindSourceToProperty(source As Object, d As DependencyObject, p As DependencyProperty)
        Dim Binding As New Binding With {
            .Source = source,
            .Mode = BindingMode.OneWay,
            .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        }

        BindingOperations.SetBinding(d, p, Binding)
    End Sub

    Private Shared Sub ResizeHelperChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' When ResizeHelper is set back to Nothing there is no helper to hand the thumb to.
        Dim ownerResizeHelper As ResizeHelper = CType(e.NewValue, ResizeHelper)
        If ownerResizeHelper Is Nothing Then Return
        ' d is always a ResizeThumbBase here because the property is registered on that type, so
        ' the TryCast yields this thumb.
        ownerResizeHelper.Thumb = TryCast(d, Thumb)

        If d.GetValue(ResizeTargetProperty) IsNot Nothing Then
            BindSourceToProperty(d.GetValue(ResizeTargetProperty), ownerResizeHelper, ResizeHelper.ResizeTargetProperty)
        End If
    End Sub

End Class

Public Class ResizeThumbVer
    Inherits ResizeThumbBase

    Public Sub New()

    End Sub


    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(ResizeThumbVer), New FrameworkPropertyMetadata(GetType(ResizeThumbVer)))
    End Sub
End Class

Public Class ResizeThumbHor
    Inherits ResizeThumbBase

    Public Sub New()

    End Sub


    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(ResizeThumbHor), New FrameworkPropertyMetadata(GetType(ResizeThumbHor)))
    End Sub
End Class
