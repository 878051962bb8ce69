' Extends the WPF collection view source with three dependency properties that a Filter handler
' reads to decide which tools to show: whether the source lists pinned tools, a docking side and a
' page number. Changing Side or CurrentPage refreshes the view, so the filter runs again over
' every item. IsPinned has no change callback, so setting it does not refilter on its own.
Imports System.Windows
Imports System.Windows.Data

Public Class ToolCollectionViewSource
    Inherits CollectionViewSource

#Region "IsPinned DependencyProperty"

    ''' <summary>
    ''' IsPinned Dependency Property
    ''' </summary>
    Public Shared ReadOnly IsPinnedProperty As DependencyProperty =
        DependencyProperty.Register("IsPinned", GetType(Boolean), GetType(ToolCollectionViewSource),
                                    New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Gets or sets the IsPinned property. 
    ''' </summary>
    Public Property IsPinned() As Boolean
        Get
            Return GetValue(IsPinnedProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsPinnedProperty, value)
        End Set
    End Property

#End Region 'IsPinned Dependency Property

#Region "Side DependencyProperty"

    ''' <summary>
    ''' Side Dependency Property
    ''' </summary>
    Public Shared ReadOnly SideProperty As DependencyProperty =
        DependencyProperty.Register("Side", GetType(HorizontalAlignment), GetType(ToolCollectionViewSource),
                                    New PropertyMetadata(New PropertyChangedCallback(AddressOf RequestRefilter)))

    ''' <summary>
    ''' Gets or sets the Side property. 
    ''' </summary>
    Public Property Side() As HorizontalAlignment
        Get
            Return GetValue(SideProperty)
        End Get
        Set(ByVal value As HorizontalAlignment)
            SetValue(SideProperty, value)
        End Set
    End Property

#End Region 'Side Dependency Property

#Region "CurrentPage DependencyProperty"

    ''' <summary>
    ''' CurrentPage Dependency Property
    ''' </summary>
    Public Shared ReadOnly CurrentPageProperty As DependencyProperty =
        DependencyProperty.Register("CurrentPage", GetType(Integer), GetType(ToolCollectionViewSource),
                                    New PropertyMetadata(-1, New PropertyChangedCallback(AddressOf RequestRefilter)))

    ''' <summary>
    ''' Shared change callback for Side and CurrentPage. The cast holds because both properties are
    ''' registered with this class as owner.
    ''' </summary>
    Private Shared Sub RequestRefilter(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim sender As ToolCollectionViewSource = DirectCast(d, ToolCollectionViewSource)
        sender.RefilterNow()
    End Sub

    Private Sub RefilterNow()
        ' View stays Nothing until a Source collection is attached, so a change made before then
        ' is only stored and takes effect at the first filtering.
        If View IsNot Nothing Then
            View.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Gets or sets the CurrentPage property. 
    ''' </summary>
    Public Property CurrentPage() As Integer
        Get
            ' The default of -1 means the filter applies no page restriction. Any value from 0 up
            ' limits the view to tools on that page.
            Return CInt(GetValue(CurrentPageProperty))
        End Get
        Set(ByVal value As Integer)
            SetValue(CurrentPageProperty, value)
        End Set
    End Property

#End Region 'CurrentPage Dependency Property

End Class
