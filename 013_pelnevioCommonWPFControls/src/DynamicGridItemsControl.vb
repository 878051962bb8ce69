' An ItemsControl whose item containers are instances of the type in ContainerType, created by
' reflection for each item, with a default style keyed to its own type.
Imports System.Windows
Imports System.Windows.Controls

Public Class DynamicGridItemsControl
    Inherits ItemsControl

    ''' <summary>
    ''' The default is ContentPresenter. The type needs a public parameterless constructor and must
    ''' derive from DependencyObject, because GetContainerForItemOverride creates it with
    ''' Activator.CreateInstance.
    ''' </summary>
    Public Shared ReadOnly ContainerTypeProperty As DependencyProperty =
        DependencyProperty.Register("ContainerType", GetType(Type),
        GetType(DynamicGridItemsControl), New PropertyMetadata(GetType(ContentPresenter)))

    ''' <summary>
    ''' This binds two-way by default, so a binding writes back to its source without Mode being
    ''' set.
    ''' </summary>
    Public Shared ReadOnly MaxSegmentsProperty As DependencyProperty =
        DependencyProperty.Register("MaxSegments", GetType(Integer),
                                    GetType(DynamicGridItemsControl),
                                    New FrameworkPropertyMetadata(0,
                                   FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    Public Property ContainerType() As Type
        Get
            Return GetValue(ContainerTypeProperty)
        End Get
        Set(ByVal value As Type)
            SetValue(ContainerTypeProperty, value)
        End Set
    End Property

    Shared Sub New()

        DefaultStyleKeyProperty.OverrideMetadata(GetType(DynamicGridItemsControl),
                                                 New FrameworkPropertyMetadata(GetType(DynamicGridItemsControl)))

    End Sub

    Public Property MaxSegments As Integer
        Get
            Return GetValue(MaxSegmentsProperty)
        End Get
        Set(value As Integer)
            SetValue(MaxSegmentsProperty, value)
        End Set
    End Property

    Protected Overrides Function GetContainerForItemOverride() As DependencyObject
        Return Activator.CreateInstance(ContainerType)
    End Function

    ''' <summary>
    ''' On load it calls OnRenderSizeChanged with a synthetic change from a 0x0 size, with both
    ''' width and height flagged as changed.
    ''' </summary>
    Private Sub DynamicGridItemsControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        OnRenderSizeChanged(New SizeChangedInfo(Me, New Size(0, 0), True, True))
    End Sub

End Class
