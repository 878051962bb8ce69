' A subclass of the Xceed DataGridControl that lets an IColumnHandler follow changes to the grid's
' column collection. The handler is assigned through a dependency property, so it can be bound.
' The change callback moves the Columns.CollectionChanged subscription from the previous handler
' to the new one.
Imports System.Windows
Imports Xceed.Wpf.DataGrid

''' <summary>
''' Enhanced dataGrid to open up event handling for columns
''' </summary>
''' <remarks></remarks>
Public Class ExtendedDataGrid
    Inherits DataGridControl


    ''' <summary>
    ''' The change callback is the only place subscriptions are managed, so assigning the handler
    ''' through this property is what wires it up.
    ''' </summary>
    Public Shared ReadOnly ColumnHandlerProperty As DependencyProperty = _
        DependencyProperty.Register("ColumnHandler", GetType(IColumnHandler), _
                                    GetType(ExtendedDataGrid), _
                                    New PropertyMetadata(AddressOf OnColumnHandlerChanged))


#Region "Enhanced event accession"

    Public Property ColumnHandler() As IColumnHandler
        Get
            Return CType(GetValue(ColumnHandlerProperty), IColumnHandler)
        End Get
        Set(ByVal value As IColumnHandler)
            SetValue(ColumnHandlerProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The old handler is detached before the new one is attached, so a replaced handler stops
    ''' receiving column events and is not left subscribed. Setting Nothing only detaches, and
    ''' assigning the same handler again does not fire the callback. RemoveHandler finds the earlier
    ''' subscription because both delegates target the same instance method.
    ''' </summary>
    Private Shared Sub OnColumnHandlerChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim control As ExtendedDataGrid = CType(d, ExtendedDataGrid)

        If Not e.OldValue Is Nothing Then
            RemoveHandler control.Columns.CollectionChanged, AddressOf CType(e.OldValue, IColumnHandler).OnColumnCollectionChanged
        End If

        If Not e.NewValue Is Nothing Then
            AddHandler control.Columns.CollectionChanged, AddressOf CType(e.NewValue, IColumnHandler).OnColumnCollectionChanged
        End If
    End Sub

#End Region

End Class
