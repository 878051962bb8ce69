' WPF helpers for tree views, visual-tree searches, adorner lookup, image loading and a shared
' resource dictionary. The tree functions expand or collapse items recursively through their
' generated containers. FindRootAdornerLayer chains FindVisualRoot and FindVisualChild to reach
' the first element under the window's adorner decorator. CommonResources loads its dictionary
' from a pack URI on first use and reuses it afterwards.
Imports System.Windows.Controls
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports pelnevio.Common.Resources
Imports System.Windows.Documents

Public Module Functions

    Private myResourceDictionary As New ResourceDictionary
    Public Sub ExpandAllNodes(ByVal treeItem As TreeViewItem)
        treeItem.IsExpanded = True
        If treeItem.ItemsSource IsNot Nothing Then
            For Each item As Object In treeItem.ItemsSource
                ' Containers are generated during layout, so children of a node expanded just now,
                ' or of a virtualized node, may yield Nothing here and are not recursed into.
                Dim elem As TreeViewItem = DirectCast(treeItem.ItemContainerGenerator.ContainerFromItem(item), TreeViewItem)
                If elem IsNot Nothing Then ExpandAllNodes(elem)
            Next
        End If
    End Sub

    Public Sub CollapseAllNodes(ByVal treeItem As TreeViewItem)
        treeItem.IsExpanded = False
        If treeItem.ItemsSource IsNot Nothing Then
            For Each item As Object In treeItem.ItemsSource
                ' The collapse walk mirrors the expand walk and likewise skips items that have no
                ' generated container.
                Dim elem As TreeViewItem = DirectCast(treeItem.ItemContainerGenerator.ContainerFromItem(item), TreeViewItem)
                If elem IsNot Nothing Then CollapseAllNodes(elem)
            Next
        End If
    End Sub

    ''' <summary>
    ''' v selects expand (True) or collapse (False) for each top-level item. Only ItemsSource is
    ''' walked, so a TreeView filled directly through Items is left untouched.
    ''' </summary>
    Public Sub ExpandAll(ByVal treeView As TreeView, ByVal v As Boolean)
        If treeView.ItemsSource IsNot Nothing Then
            For Each item As Object In treeView.ItemsSource
                Dim elem As TreeViewItem = DirectCast(treeView.ItemContainerGenerator.ContainerFromItem(item), TreeViewItem)
                If elem IsNot Nothing Then
                    If v Then
                        ExpandAllNodes(elem)
                    Else
                        CollapseAllNodes(elem)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The search is depth-first. A child is tested before its descendants, and earlier siblings'
    ''' subtrees are searched before later siblings, so the first match in that order is returned.
    ''' If nothing matches, the result is Nothing.
    ''' </summary>
    Public Function FindVisualChild(Of T As DependencyObject)(ByVal obj As DependencyObject) As T
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(obj) - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(obj, i)
            If TypeOf child Is T Then
                Return CType(child, T)
            Else
                Dim childOfChild As DependencyObject = FindVisualChild(Of T)(child)
                If childOfChild IsNot Nothing Then
                    Return CType(childOfChild, T)
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the parent of the specified type(Window, Control, etc..) based on the current leave's position in the visual tree.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="obj"></param>
    ''' <returns></returns>
    Friend Function FindParent(Of T As DependencyObject)(ByVal obj As DependencyObject) As T

        Dim parent = VisualTreeHelper.GetParent(obj)

        If parent Is Nothing Then Return Nothing

        If TypeOf parent Is T Then Return CType(parent, T)

        ' Each call climbs one visual parent and stops at the root, returning Nothing when no
        ' ancestor is of type T. obj itself is never tested.
        Return FindParent(Of T)(parent)
    End Function

    ''' <summary>
    ''' Finds the Visual Tree root of the specified Node.
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <returns></returns>
    Friend Function FindVisualRoot(ByVal obj As DependencyObject) As DependencyObject
        'Loops up the visual tree through parents until it gets the tree root.
        Dim parent = VisualTreeHelper.GetParent(obj)

        ' An element with no visual parent is its own root.
        If parent Is Nothing Then Return obj

        Return FindVisualRoot(parent)
    End Function

    ''' <summary>
    ''' Gets the window's adorner layer
    ''' </summary>
    ''' <param name="SourceObject"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function FindRootAdornerLayer(ByVal SourceObject As DependencyObject) As UIElement
        ' Get the root node that contains the adorner layer
        Try
            ' This finds the first AdornerDecorator under the root, then the first UIElement
            ' inside it. If there is no decorator, Nothing is passed into the outer search; the
            ' exception that follows is rethrown as an ArgumentException.
            Return FindVisualChild(Of UIElement)(FindVisualChild(Of AdornerDecorator)(FindVisualRoot(SourceObject)))
        Catch ex As Exception
            Throw New ArgumentException("could not find Adorner layer")
        End Try
    End Function

    Public Function StringToImageSource(ByVal value As String) As ImageSource

        Dim signBitImage As New BitmapImage()

        signBitImage.BeginInit()
        ' The source must be set between BeginInit and EndInit, and the image starts loading from
        ' the URI at EndInit.
        signBitImage.UriSource = ConverterHelpers.StringToImageUriSource(value)
        signBitImage.EndInit()
        Return signBitImage

    End Function


    Private _CommonResources As ResourceDictionary
    Friend ReadOnly Property CommonResources As ResourceDictionary
        Get
            If _CommonResources Is Nothing Then
                ' The dictionary is created once and cached in the module field, so every caller
                ' shares the same instance.
                _CommonResources = New ResourceDictionary With {
                    .Source = New Uri("/galroZa;component/Resources/CommonResources.xaml", UriKind.RelativeOrAbsolute)
                }
            End If
            Return _CommonResources
        End Get
    End Property

End Module
