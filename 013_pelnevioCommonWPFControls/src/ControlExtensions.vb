' Helpers for WPF visual trees. A depth-first search finds the first descendant of a given type,
' and the scroll helper uses it to locate a scroll viewer inside an items control. The module also
' sets up two-way bindings of dependency properties between elements and looks up an element's
' size with a fallback. It holds no state, and each helper works only on the elements passed in.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media

Module ControlExtensions
    ''' <summary>
    ''' Walks the tree depth-first in child order and tests each child before descending into it, so
    ''' a deep match in an early branch wins over a shallow one in a later branch. depObj itself is
    ''' never tested, and the result is Nothing for a null root or when nothing matches.
    ''' </summary>
    Public Function GetChildOfType(Of T As DependencyObject)(depObj As DependencyObject) As T
        If (depObj Is Nothing) Then Return Nothing

        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(depObj) - 1

            Dim child = VisualTreeHelper.GetChild(depObj, i)

            Dim result = TryCast(child, T)
            If (result Is Nothing) Then
                result = GetChildOfType(Of T)(child)
            End If

            If result IsNot Nothing Then Return result

        Next
        Return Nothing
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Sub ScrollIntoView(control As ItemsControl, item As Object)
        ' A SmartScrollViewer is preferred, and any ScrollViewer is the fallback.
        Dim scrollViewer As ScrollViewer = GetChildOfType(Of SmartScrollViewer)(control)
        If scrollViewer Is Nothing Then
            scrollViewer = GetChildOfType(Of ScrollViewer)(control)
        End If
        If scrollViewer IsNot Nothing Then
            Dim index = control.Items.IndexOf(item)
            If index <> -1 Then
                ' The item's index is used directly as the offset, which matches item positions
                ' when the viewer scrolls in item units. An item not in Items leaves the scroll
                ' position unchanged.
                scrollViewer.ScrollToVerticalOffset(index)
            End If
        End If
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Sub BindAttachedProperties(target As FrameworkElement, source As FrameworkElement, ParamArray properties() As DependencyProperty)
        For Each dp In properties
            ' Each listed property on target is bound two-way to the same property on source, so a
            ' change on either side reaches the other. An empty list does nothing.
            Dim b = New Binding() With {.Source = source, .Path = New PropertyPath(dp), .Mode = BindingMode.TwoWay}
            target.SetBinding(dp, b)
        Next
    End Sub


    <System.Runtime.CompilerServices.Extension()>
    Sub BindAttachedProperties(target As FrameworkElement, source As FrameworkElement, properties As IEnumerable(Of DependencyProperty))
        For Each dp In properties
            Dim b = New Binding() With {.Source = source, .Path = New PropertyPath(dp), .Mode = BindingMode.TwoWay}
            target.SetBinding(dp, b)
        Next
    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function GetActualSize(parent As FrameworkElement) As Size
        Try
            ' parent.GetActualSize causes exceptions in Silverlight as sometimes the actual bounds 
            ' cannot be computed yet. Since we are not interested in exact pixels but only want to 
            ' make something visible in the viewport, we use this as a fallback: 
            Dim cp = TryCast(parent, ContentPresenter)
            If cp IsNot Nothing Then
                ' A presenter with no visual descendants gives Rect.Empty, whose Size is
                ' Size.Empty, so the code falls through to ActualWidth and ActualHeight. An
                ' exception thrown in this lookup also ends there.
                Dim actualBounds = VisualTreeHelper.GetDescendantBounds(cp)
                If Not actualBounds.Size.IsEmpty Then
                    Return actualBounds.Size
                End If
            End If
        Catch ex As Exception
        End Try

        Return New Size(parent.ActualWidth, parent.ActualHeight)
    End Function
End Module
