' A Grid that lays itself out as equal star-sized rows or columns with GridSplitters between them,
' rebuilt whenever RowCount or ColCount changes. TrySetupGrid clears the old definitions and
' splitters, then builds rows if RowCount is positive, otherwise columns if ColCount is positive,
' so rows win when both are set. Segments and splitters interleave: segment n sits at index 2n and
' splitter k at 2k+1, and the attached Segment property places a child at the matching row and
' column. MinSpace and GridSplitterStyle inherit down the element tree and are read only while
' building.
Imports pelnevio.Common.Logging
Imports System.Windows
Imports System.Windows.Controls
Imports NLog

Public Class DynamicGrid
    Inherits Grid

    Private Shared ReadOnly log As New LogService(LogManager.GetCurrentClassLogger())

    Public Enum DynamicDirection
        Undefined
        Rows
        Columns
    End Enum

#Region " Dependency Properties "
    ''' <summary>
    ''' These are attached so the accessors work on any element, but TrySetupGrid ignores targets
    ''' that are not a DynamicGrid. Any change, even back to 0, causes a full rebuild.
    ''' </summary>
    Public Shared ReadOnly RowCountProperty As DependencyProperty = DependencyProperty.RegisterAttached("RowCount", GetType(Integer), GetType(DynamicGrid), New PropertyMetadata(0, AddressOf TrySetupGrid))
    Public Shared ReadOnly ColCountProperty As DependencyProperty = DependencyProperty.RegisterAttached("ColCount", GetType(Integer), GetType(DynamicGrid), New PropertyMetadata(0, AddressOf TrySetupGrid))
    ''' <summary>
    ''' Because it inherits, a value set on an ancestor reaches the grid. It becomes the MinHeight
    ''' or MinWidth of each star row or column at build time only, since no callback rebuilds when
    ''' it changes.
    ''' </summary>
    Public Shared ReadOnly MinSpaceProperty As DependencyProperty = DependencyProperty.RegisterAttached("MinSpace", GetType(Double), GetType(DynamicGrid), New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.Inherits))
    ''' <summary>
    ''' Set on a child to place it in segment n; the callback turns n into grid row and column 2n.
    ''' </summary>
    Public Shared ReadOnly SegmentProperty As DependencyProperty = DependencyProperty.RegisterAttached("Segment", GetType(Integer), GetType(DynamicGrid), New PropertyMetadata(0, AddressOf SegmentChanged))

    ''' <summary>
    ''' Because it inherits, an ancestor's value reaches the grid, which reads it when each splitter
    ''' is created.
    ''' </summary>
    Public Shared ReadOnly GridSplitterStyleProperty As DependencyProperty = DependencyProperty.RegisterAttached("GridSplitterStyle", GetType(Style), GetType(DynamicGrid), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.Inherits))

#Region " Row Count "
    Public Shared Function GetRowCount(ByVal element As DependencyObject) As Integer
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        Return element.GetValue(RowCountProperty)
    End Function

    Public Shared Sub SetRowCount(ByVal element As DependencyObject, ByVal value As Integer)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(RowCountProperty, value)
    End Sub

    Public Property RowCount As Integer
        Get
            Return GetValue(RowCountProperty)
        End Get
        Set(value As Integer)
            SetValue(RowCountProperty, value)
        End Set
    End Property
#End Region

#Region " Col Count "
    Public Shared Function GetColCount(ByVal element As DependencyObject) As Integer
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        Return element.GetValue(ColCountProperty)
    End Function

    Public Shared Sub SetColCount(ByVal element As DependencyObject, ByVal value As Integer)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(ColCountProperty, value)
    End Sub

    Public Property ColCount As Integer
        Get
            Return GetValue(ColCountProperty)
        End Get
        Set(value As Integer)
            SetValue(ColCountProperty, value)
        End Set
    End Property
#End Region

#Region " Min Space "
    Public Shared Function GetMinSpace(ByVal element As DependencyObject) As Double
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        Return element.GetValue(MinSpaceProperty)
    End Function

    Public Shared Sub SetMinSpace(ByVal element As DependencyObject, ByVal value As Double)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(MinSpaceProperty, value)
    End Sub

    Public Property MinSpace As Double
        Get
            Return GetValue(MinSpaceProperty)
        End Get
        Set(value As Double)
            SetValue(MinSpaceProperty, value)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The shared change callback for both counts. For example, moving RowCount from 3 to 2 clears
    ''' five row definitions and two splitters, then builds three rows with one splitter. Exceptions
    ''' are logged as warnings and not rethrown.
    ''' </summary>
    Private Shared Sub TrySetupGrid(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            Dim grid As DynamicGrid = TryCast(d, DynamicGrid)
            If grid Is Nothing Then Exit Sub

            grid.ClearAll()

            If grid.RowCount > 0 Then
                grid.SetupRows()
            ElseIf grid.ColCount > 0 Then
                grid.SetupCols()
            End If
        Catch ex As Exception
            log.Warn(ex, "While Trying to set up DynamicGrid")
        End Try
    End Sub

    ''' <summary>
    ''' Removes only the splitters this grid created; other children stay and keep their Grid.Row
    ''' and Grid.Column values. Clearing the dictionary makes GetSplitter create new splitters on
    ''' the next build.
    ''' </summary>
    Private Sub ClearAll()
        For Each splitter In Splitters
            InternalChildren.Remove(splitter.Value)
        Next

        Splitters.Clear()

        ColumnDefinitions.Clear()
        RowDefinitions.Clear()
    End Sub

#End Region

#Region " Mode "
    ''' <summary>
    ''' Holds the direction the last build produced; it stays Undefined until a positive count is
    ''' first built.
    ''' </summary>
    Private _Mode As DynamicDirection = DynamicDirection.Undefined

    Public ReadOnly Property Mode As DynamicDirection
        Get
            Return _Mode
        End Get
    End Property

#End Region

#Region " Setup Grid "
    ''' <summary>
    ''' With RowCount = 3 the definitions become star, auto, star, auto, star (five rows), and
    ''' splitters 0 and 1 land in rows 1 and 3. Counts of zero or less never get here because
    ''' TrySetupGrid checks for a positive count.
    ''' </summary>
    Private Sub SetupRows()
        For i = 1 To RowCount
            RowDefinitions.Add(New RowDefinition With {.MinHeight = MinSpace, .Height = New GridLength(1, GridUnitType.Star)})

            If i < RowCount Then 'if not the last, add height of auto for splitter, and then add splitter
                RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
                ' i - 1 is the zero-based splitter index. The return value is unused because
                ' GetSplitter has already added the splitter to the children.
                GetRowSplitter(i - 1)
            End If
        Next

        _Mode = DynamicDirection.Rows
    End Sub

    ''' <summary>
    ''' Same interleaving as SetupRows, along columns: ColCount = 2 gives star, auto, star with one
    ''' splitter in column 1.
    ''' </summary>
    Private Sub SetupCols()
        For i = 1 To ColCount
            ColumnDefinitions.Add(New ColumnDefinition With {.MinWidth = MinSpace, .Width = New GridLength(1, GridUnitType.Star)})

            If i < ColCount Then 'if not the last, add width of auto for splitter, and then add splitter
                ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
                GetColumnSplitter(i - 1)
            End If
        Next

        _Mode = DynamicDirection.Columns
    End Sub


#End Region


#Region " Splitters "
    ''' <summary>
    ''' Splitters keyed by zero-based index, created on demand and dropped by ClearAll.
    ''' </summary>
    Private _Splitters As Dictionary(Of Integer, GridSplitter)
    Private ReadOnly Property Splitters As Dictionary(Of Integer, GridSplitter)
        Get
            If _Splitters Is Nothing Then _Splitters = New Dictionary(Of Integer, GridSplitter)
            Return _Splitters
        End Get
    End Property

    ''' <summary>
    ''' A splitter is created, styled and added to InternalChildren only on the first request for
    ''' its index, so later calls return the same instance without adding it twice.
    ''' </summary>
    Private Function GetSplitter(index As Integer) As GridSplitter
        If Not Splitters.ContainsKey(index) Then
            Splitters(index) = New GridSplitter()

            ApplySplitterStyle(Splitters(index))

            InternalChildren.Add(Splitters(index))
        End If

        Return Splitters(index)
    End Function

    ''' <summary>
    ''' The style is read from this grid, so an inherited GridSplitterStyle from an ancestor
    ''' applies. It is applied once, at creation.
    ''' </summary>
    Private Sub ApplySplitterStyle(splitter As GridSplitter)
        Try
            Dim style = DynamicGrid.GetGridSplitterStyle(Me)

            splitter.Style = style
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The splitter spans the full width at the top of its auto row, and its MinHeight of 5 gives
    ''' that row its height. PreviousAndNext resizes the star rows on both sides. SetCurrentValue
    ''' sets the row without replacing a binding; index 1 goes to row 3.
    ''' </summary>
    Private Function GetRowSplitter(index As Integer) As GridSplitter
        Dim splitter = GetSplitter(index)

        splitter.HorizontalAlignment = HorizontalAlignment.Stretch
        splitter.VerticalAlignment = VerticalAlignment.Top
        splitter.ResizeDirection = GridResizeDirection.Rows
        splitter.ResizeBehavior = GridResizeBehavior.PreviousAndNext
        splitter.MinHeight = 5
        splitter.SetCurrentValue(Grid.RowProperty, index * 2 + 1)

        Return splitter
    End Function

    ''' <summary>
    ''' The column counterpart: it stretches vertically at the left of its auto column with MinWidth
    ''' 5, and index 0 goes to column 1.
    ''' </summary>
    Private Function GetColumnSplitter(index As Integer) As GridSplitter
        Dim splitter = GetSplitter(index)

        splitter.HorizontalAlignment = HorizontalAlignment.Left
        splitter.VerticalAlignment = VerticalAlignment.Stretch
        splitter.ResizeDirection = GridResizeDirection.Columns
        splitter.ResizeBehavior = GridResizeBehavior.PreviousAndNext
        splitter.MinWidth = 5
        splitter.SetCurrentValue(Grid.ColumnProperty, index * 2 + 1)

        Return splitter
    End Function
#End Region

#Region " Segment "
    Public Shared Function GetSegment(ByVal element As DependencyObject) As Integer
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        Return element.GetValue(SegmentProperty)
    End Function

    Public Shared Sub SetSegment(ByVal element As DependencyObject, ByVal value As Integer)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(SegmentProperty, value)
    End Sub

    ''' <summary>
    ''' Both Grid.Row and Grid.Column get twice the segment, so the element lands in the nth star
    ''' slot whichever direction the grid uses. For example, segment 2 in a row-mode grid gets row 4
    ''' and column 4, and the grid clamps that column to its only column.
    ''' </summary>
    Private Shared Sub SegmentChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            Dim segment As Integer = CInt(e.NewValue) * 2
            d.SetCurrentValue(Grid.RowProperty, segment)
            d.SetCurrentValue(Grid.ColumnProperty, segment)
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region " Splitter Style "
    Public Shared Function GetGridSplitterStyle(ByVal element As DependencyObject) As Style
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        Return CType(element.GetValue(GridSplitterStyleProperty), Style)
    End Function

    Public Shared Sub SetGridSplitterStyle(ByVal element As DependencyObject, ByVal value As Style)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(GridSplitterStyleProperty, value)
    End Sub
#End Region

End Class
