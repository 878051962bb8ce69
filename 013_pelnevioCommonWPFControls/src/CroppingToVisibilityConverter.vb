' Two multi-value converters that judge how much of an element is visible inside its nearest
' ItemsControl ancestor. Both take the element from the first binding value, locate the container
' with FindParent and ask VisibilityHelper.IsObjectVisibleInContainer for a ControlVisibility
' state. One maps that state to a Visibility; the other passes the state on unchanged.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class CroppingToVisibilityConverter
    Implements IMultiValueConverter

    Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' Only the first binding value is read. The other values in the MultiBinding only make WPF
        ' call Convert again when they change. Anything that is not a FrameworkElement becomes
        ' Nothing here.
        Dim Control = TryCast(values(0), FrameworkElement)
        Dim parentItemsControl = FindParent(Of ItemsControl)(Control)

        Dim visibilityState = VisibilityHelper.IsObjectVisibleInContainer(Control, parentItemsControl)

        ' Only Full and FullHeightPartialWidth count as shown. Hidden, unlike Collapsed, keeps the
        ' element's layout space, so hiding it does not shift its neighbours.
        If visibilityState = ControlVisibility.Full OrElse visibilityState = ControlVisibility.FullHeightPartialWidth Then
            Return Visibility.Visible
        End If

        Return Visibility.Hidden
    End Function

    Function ConvertBack(value As Object, targetType() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Nothing
    End Function
End Class

Public Class CroppingToControlVisibilityConverter
    Implements IMultiValueConverter

    Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim Control = TryCast(values(0), FrameworkElement)
        Dim parentItemsControl = FindParent(Of ItemsControl)(Control)

        ' The raw state is returned so that triggers on the target can react to partial states as
        ' well.
        Return VisibilityHelper.IsObjectVisibleInContainer(Control, parentItemsControl)
    End Function

    Function ConvertBack(value As Object, targetType() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
