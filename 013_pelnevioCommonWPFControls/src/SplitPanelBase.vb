' Two-pane headered control whose template must supply a GridSplitter named _GridSplitterControl
' and two grid definitions named _HeaderDefinition and _ContentDefinition; subclasses decide
' through IsHorizontal whether those are columns or rows. After the template is applied, each
' splitter drag and each size change checks the panes. A pane whose rendered length falls below
' 90% of MagneticThreshold is collapsed to zero star after the current lengths are saved, and
' dragging far enough back restores them. CollapseState records which pane, if any, is collapsed,
' and both the drag handler and the save step read it.
Imports pelnevio.Common.Enums
Imports System.Windows
Imports System.Windows.Controls

Public MustInherit Class SplitPanelBase
    Inherits HeaderedContentControl

    ''' <summary>
    ''' Looked up in OnApplyTemplate; Nothing before the template is applied.
    ''' </summary>
    Dim SplitterControl As GridSplitter
    Dim HeaderDefinition As DefinitionBase
    Dim ContentDefinition As DefinitionBase

    ''' <summary>
    ''' Lengths saved, units included, when a pane first collapses from NoneCollapsed. They start at
    ''' 1 star each, so restoring before any save gives two equal panes.
    ''' </summary>
    Private _LastHeaderDimension As GridLength
    Private _LastContentDimension As GridLength

    Protected Sub New()
        _LastHeaderDimension = New GridLength(1, GridUnitType.Star)
        _LastContentDimension = New GridLength(1, GridUnitType.Star)
    End Sub

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()

        ' GetTemplateChild returns DependencyObject and the assignment converts implicitly. A
        ' template without a part of this name leaves the field Nothing, and for the splitter the
        ' AddHandler below then throws.
        SplitterControl = GetTemplateChild("_GridSplitterControl")
        HeaderDefinition = GetTemplateChild("_HeaderDefinition")
        ContentDefinition = GetTemplateChild("_ContentDefinition")

        AddHandler SplitterControl.DragDelta, AddressOf OnDragDelta
    End Sub

    Protected Overrides Sub OnRenderSizeChanged(sizeInfo As SizeChangedInfo)
        MyBase.OnRenderSizeChanged(sizeInfo)

        AssertStarUnit()

        CheckEdges()

    End Sub

    ''' <summary>
    ''' If either definition is not star-sized, both are rewritten as star values equal to their
    ''' rendered pixel lengths, keeping the current split: header 200 px and content 600 px become
    ''' 200* and 600*, a 1:3 ratio that later resizes preserve.
    ''' </summary>
    Private Sub AssertStarUnit()
        If GetGridLength(HeaderDefinition).GridUnitType <> GridUnitType.Star OrElse GetGridLength(ContentDefinition).GridUnitType <> GridUnitType.Star Then
            SetLength(HeaderDefinition, GetActualLength(HeaderDefinition))
            SetLength(ContentDefinition, GetActualLength(ContentDefinition))
        End If
    End Sub

    Private Sub OnDragDelta(sender As Object, e As Controls.Primitives.DragDeltaEventArgs)
        Dim delta As Double = GetLength(e)

        ' A collapsed pane reopens only when the drag exceeds MagneticThreshold, negative for
        ' collapsed content and positive for a collapsed header. With threshold 100 and content
        ' collapsed, a delta of -120 restores the saved lengths, while -50 falls through to
        ' CheckEdges.
        If ((CollapseState = CollapseStates.ContentCollapsed AndAlso delta < -MagneticThreshold) OrElse
        (CollapseState = CollapseStates.HeaderCollapsed AndAlso delta > MagneticThreshold)) Then
            UnCollapse()
        Else
            CheckEdges()
        End If
    End Sub

    Private Sub CheckEdges()
        ' Collapse triggers at 90% of the threshold, e.g. below 90 px for a threshold of 100. Both
        ' checks run in turn on rendered sizes, which don't update until the next layout pass, so
        ' when both panes are short the header check also fires and HeaderCollapsed wins.
        ' MagneticEdge None skips both checks.
        If MagneticEdge = MagneticEdges.Both OrElse MagneticEdge = MagneticEdges.ContentOnly Then
            If GetActualLength(ContentDefinition) < MagneticThreshold * 0.9 Then CollapseContent()
        End If
        If MagneticEdge = MagneticEdges.Both OrElse MagneticEdge = MagneticEdges.HeaderOnly Then
            If GetActualLength(HeaderDefinition) < MagneticThreshold * 0.9 Then CollapseHeader()
        End If
    End Sub

    ''' <summary>
    ''' Restores the lengths stored when the panel last collapsed from the uncollapsed state,
    ''' including their unit.
    ''' </summary>
    Private Sub UnCollapse()
        SetLength(HeaderDefinition, _LastHeaderDimension)
        SetLength(ContentDefinition, _LastContentDimension)

        CollapseState = CollapseStates.NoneCollapsed
    End Sub

    Private Sub CollapseHeader()
        SaveCurrentLengthsToBuffer()
        ' Zero star against one star hands all the space to the other pane, whatever the panel's
        ' size.
        SetLength(HeaderDefinition, 0)
        SetLength(ContentDefinition, 1)

        CollapseState = CollapseStates.HeaderCollapsed
    End Sub

    Private Sub CollapseContent()
        SaveCurrentLengthsToBuffer()
        SetLength(HeaderDefinition, 1)
        SetLength(ContentDefinition, 0)
        CollapseState = CollapseStates.ContentCollapsed
    End Sub

    ''' <summary>
    ''' Saves only from the uncollapsed state. Repeated CheckEdges calls on an already collapsed
    ''' pane, or a switch straight from one collapsed pane to the other, keep the lengths from
    ''' before the first collapse.
    ''' </summary>
    Private Sub SaveCurrentLengthsToBuffer()
        If CollapseState <> CollapseStates.NoneCollapsed Then Return
        _LastHeaderDimension = GetGridLength(HeaderDefinition)
        _LastContentDimension = GetGridLength(ContentDefinition)
    End Sub

#Region "Native access to column/row dimension"
    Private Function GetLength(e As Controls.Primitives.DragDeltaEventArgs) As Double
        If IsHorizontal Then Return e.HorizontalChange
        Return e.VerticalChange
    End Function

    Private Sub SetLength(def As DefinitionBase, val As GridLength)
        ' The cast needs the template's definitions to match IsHorizontal, columns when True and
        ' rows when False; a mismatch throws InvalidCastException.
        If IsHorizontal Then CType(def, ColumnDefinition).Width = val Else _
        CType(def, RowDefinition).Height = val
    End Sub

    ''' <summary>
    ''' Plain numbers are taken as star weights, so 0 and 1 are proportions, not pixels.
    ''' </summary>
    Private Sub SetLength(def As DefinitionBase, val As Double)
        SetLength(def, New GridLength(val, GridUnitType.Star))
    End Sub

    Private Function GetGridLength(source As DefinitionBase) As GridLength
        If IsHorizontal Then
            Return CType(source, ColumnDefinition).Width
        Else
            Return CType(source, RowDefinition).Height
        End If
    End Function

    ''' <summary>
    ''' Rendered pixel size, unlike Width or Height, which may be a star or auto value.
    ''' </summary>
    Private Function GetActualLength(source As DefinitionBase) As Double
        If IsHorizontal Then
            Return CType(source, ColumnDefinition).ActualWidth
        Else
            Return CType(source, RowDefinition).ActualHeight
        End If
    End Function
#End Region

#Region "Properties"
    '==============================================================
    ' Properties
    '==============================================================

    Public Enum MagneticEdges
        None
        HeaderOnly
        ContentOnly
        Both
    End Enum

    Public Enum CollapseStates
        NoneCollapsed
        HeaderCollapsed
        ContentCollapsed
    End Enum

    Public Property MinContentLength As Double
        Get
            Return GetValue(MinContentLengthProperty)
        End Get
        Set(value As Double)
            SetValue(MinContentLengthProperty, value)
        End Set
    End Property
    Public Shared ReadOnly MinContentLengthProperty As DependencyProperty = _
        DependencyProperty.Register("MinContentLength", GetType(Double), GetType(SplitPanelBase), New PropertyMetadata(0.0))

    Public Property MinHeaderLength As Double
        Get
            Return GetValue(MinHeaderLengthProperty)
        End Get
        Set(value As Double)
            SetValue(MinHeaderLengthProperty, value)
        End Set
    End Property
    Public Shared ReadOnly MinHeaderLengthProperty As DependencyProperty = _
        DependencyProperty.Register("MinHeaderLength", GetType(Double), GetType(SplitPanelBase), New PropertyMetadata(0.0))

    Public Property InitialContentLength As GridLength
        Get
            Dim b = GetValue(InitialContentLengthProperty)
            If b Is Nothing Then
                Return Nothing
            Else
                Return DirectCast(b, GridLength)
            End If
        End Get
        Set(value As GridLength)
            SetValue(InitialContentLengthProperty, value)
        End Set
    End Property
    Public Shared ReadOnly InitialContentLengthProperty As DependencyProperty = _
        DependencyProperty.Register("InitialContentLength", GetType(GridLength), GetType(SplitPanelBase), New PropertyMetadata(New GridLength(1, GridUnitType.Star)))

    Public Property InitialHeaderLength As GridLength
        Get
            Dim b = GetValue(InitialHeaderLengthProperty)
            If b Is Nothing Then
                Return Nothing
            Else
                Return DirectCast(b, GridLength)
            End If
        End Get
        Set(value As GridLength)
            SetValue(InitialHeaderLengthProperty, value)
        End Set
    End Property
    Public Shared ReadOnly InitialHeaderLengthProperty As DependencyProperty = _
        DependencyProperty.Register("InitialHeaderLength", GetType(GridLength), GetType(SplitPanelBase), New PropertyMetadata(New GridLength(1, GridUnitType.Star)))

    Public Property HeaderCollapsedContent As Object
        Get
            Return GetValue(HeaderCollapsedContentProperty)
        End Get
        Set(value As Object)
            SetValue(HeaderCollapsedContentProperty, value)
        End Set
    End Property
    Public Shared ReadOnly HeaderCollapsedContentProperty As DependencyProperty = _
        DependencyProperty.Register("HeaderCollapsedContent", GetType(Object), GetType(SplitPanelBase), New PropertyMetadata(Nothing))

    Public Property ContentCollapsedContent As Object
        Get
            Return GetValue(ContentCollapsedContentProperty)
        End Get
        Set(value As Object)
            SetValue(ContentCollapsedContentProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ContentCollapsedContentProperty As DependencyProperty = _
        DependencyProperty.Register("ContentCollapsedContent", GetType(Object), GetType(SplitPanelBase), New PropertyMetadata(Nothing))

    Public Property MagneticEdge As MagneticEdges
        Get
            Return GetValue(MagneticEdgeProperty)
        End Get
        Set(value As MagneticEdges)
            SetValue(MagneticEdgeProperty, value)
        End Set
    End Property
    Public Shared ReadOnly MagneticEdgeProperty As DependencyProperty = _
        DependencyProperty.Register("MagneticEdge", GetType(MagneticEdges), GetType(SplitPanelBase), New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Compared against rendered pixel lengths and drag offsets; default 100.
    ''' </summary>
    Public Property MagneticThreshold As Double
        Get
            Return GetValue(MagneticThresholdProperty)
        End Get
        Set(value As Double)
            SetValue(MagneticThresholdProperty, value)
        End Set
    End Property
    Public Shared ReadOnly MagneticThresholdProperty As DependencyProperty = _
        DependencyProperty.Register("MagneticThreshold", GetType(Double), GetType(SplitPanelBase), New PropertyMetadata(100.0))

    ''' <summary>
    ''' Setting it from outside only changes the recorded state; the grid lengths stay as they are.
    ''' </summary>
    Public Property CollapseState As CollapseStates
        Get
            Return GetValue(CollapseStateProperty)
        End Get
        Set(value As CollapseStates)
            SetValue(CollapseStateProperty, value)
        End Set
    End Property
    Public Shared ReadOnly CollapseStateProperty As DependencyProperty =
        DependencyProperty.Register("CollapseState", GetType(CollapseStates), GetType(SplitPanelBase), New PropertyMetadata(CollapseStates.NoneCollapsed))

    ''' <summary>
    ''' True routes every length read and write to ColumnDefinition.Width and horizontal drag
    ''' changes; False routes them to RowDefinition.Height and vertical changes.
    ''' </summary>
    Public MustOverride ReadOnly Property IsHorizontal As Boolean
#End Region

End Class
