Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

''' <summary>
''' Places its header beside or above its content. OnRenderSizeChanged picks the layout from the
''' new width and publishes it through LabelRow, LabelColumn and ActualLabelWidth.
''' </summary>
Public Class LabeledPanel
    Inherits HeaderedContentControl

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(LabeledPanel), New FrameworkPropertyMetadata(GetType(LabeledPanel)))
    End Sub

#Region "LabelRow"

    Public Property LabelRow As Integer
        Get
            Return CInt(GetValue(LabelRowProperty))
        End Get
        Set(value As Integer)
            SetValue(LabelRowProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Row 1 with column 0 is the side-by-side layout; stacking sets row 0 and column 1.
    ''' </summary>
    Public Shared ReadOnly LabelRowProperty As DependencyProperty =
        DependencyProperty.Register("LabelRow", GetType(Integer), GetType(LabeledPanel), New PropertyMetadata(1))

#End Region

#Region "LabelColumn"

    Public Property LabelColumn As Integer
        Get
            Return CInt(GetValue(LabelColumnProperty))
        End Get
        Set(value As Integer)
            SetValue(LabelColumnProperty, value)
        End Set
    End Property

    Public Shared ReadOnly LabelColumnProperty As DependencyProperty =
        DependencyProperty.Register("LabelColumn", GetType(Integer), GetType(LabeledPanel), New PropertyMetadata(0))

#End Region

#Region "ActualLabelWidthProperty"
    ''' <summary>
    '''     ActualWidth means the actual width of label according to apparent binded sizable Property 
    '''     OnRenderSizeChanged try to define an ActualLabelWidth which is better adapted to LabeledPanel overall width, according to MinContentWidth, MinLabelWidth, MaxLabelWidth and MaxLabelWidthOffset
    ''' </summary>
    Public Property ActualLabelWidth As Double
        Get
            Return CDbl(GetValue(ActualLabelWidthProperty))
        End Get
        Set(value As Double)
            SetValue(ActualLabelWidthProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Holds 100 until the first handled size change replaces it.
    ''' </summary>
    Public Shared ReadOnly ActualLabelWidthProperty As DependencyProperty =
        DependencyProperty.Register("ActualLabelWidth", GetType(Double), GetType(LabeledPanel), New PropertyMetadata(100.0))

#End Region

#Region "automatic label width management"

    ''' <summary>
    ''' Set just before the layout properties change, so the size change they cause is not
    ''' handled again.
    ''' </summary>
    Private _Rearranging As Boolean = False

#Region "dependcy properties"

    Public Shared ReadOnly MinLabelWidthProperty As DependencyProperty =
       DependencyProperty.Register("MinLabelWidth", GetType(Double), GetType(LabeledPanel), New PropertyMetadata(50.0))

    Public Property MinLabelWidth As Double
        Get
            Return CDbl(GetValue(MinLabelWidthProperty))
        End Get
        Set(value As Double)
            SetValue(MinLabelWidthProperty, value)
        End Set
    End Property

    Public Shared ReadOnly MaxLabelWidthProperty As DependencyProperty =
        DependencyProperty.Register("MaxLabelWidth", GetType(Double), GetType(LabeledPanel), New PropertyMetadata(200.0))

    Public Property MaxLabelWidth As Double
        Get
            Return CDbl(GetValue(MaxLabelWidthProperty))
        End Get
        Set(value As Double)
            SetValue(MaxLabelWidthProperty, value)
        End Set
    End Property

    ''' <summary>
    '''     define the possible variation of absolute LabelWidth width based on MaxLabelWidth if a linear variation of the LabeledPanel breadth leads to a continuous variation of the absolute label width
    '''     If equal to zero then the required Label width during continuous variation of the LabeledPanel width is constantly the MaxLabelWidth
    ''' </summary>
    Public Shared ReadOnly MaxLabelWidthOffsetProperty As DependencyProperty =
        DependencyProperty.Register("MaxLabelWidthOffset", GetType(Double), GetType(LabeledPanel), New PropertyMetadata(0.0))

    Public Property MaxLabelWidthOffset As Double
        Get
            Return CDbl(GetValue(MaxLabelWidthOffsetProperty))
        End Get
        Set(value As Double)
            SetValue(MaxLabelWidthOffsetProperty, value)
        End Set
    End Property

    ''' <summary>
    '''     define the required minimal space that should be allocated for content in addition to LabeledPanel border margin and "smaller than ActualLabelWidth" width
    ''' </summary>
    Public Shared ReadOnly MinContentWidthProperty As DependencyProperty =
        DependencyProperty.Register("MinContentWidth", GetType(Double), GetType(LabeledPanel), New PropertyMetadata(50.0))

    Public Property MinContentWidth As Double
        Get
            Return CDbl(GetValue(MinContentWidthProperty))
        End Get
        Set(value As Double)
            SetValue(MinContentWidthProperty, value)
        End Set
    End Property
#End Region
    ''' <summary>
    '''     define the LabelWidth best adapted to the current LabeledPanel Width according to MinLabelWidth, MaxLabelWidth, MaxLabelWidthOffset and MinContentWidth properties
    ''' </summary>
    Private _DesirableLabelWidth As Double

    Private Property DesirableLabelWidth As Double
        Get
            Return _DesirableLabelWidth
        End Get
        Set(value As Double)
            ' Any change requests a rewrite of the layout properties.
            If value <> _DesirableLabelWidth Then _ReOrder = True
            _DesirableLabelWidth = value
        End Set
    End Property

    ''' <summary>
    '''     Define is the label should be located besides or above the content
    ''' </summary>
    Private _IsStacked As Boolean = False
    Private Property IsStacked As Boolean
        Get
            Return _IsStacked
        End Get
        Set(value As Boolean)
            If _IsStacked <> value Then _ReOrder = True
            _IsStacked = value
        End Set
    End Property
    ''' <summary>
    ''' Set when DesirableLabelWidth or IsStacked changes; cleared when the layout properties
    ''' are written.
    ''' </summary>
    Private _ReOrder As Boolean = False

    Protected Overrides Sub OnRenderSizeChanged(sizeInfo As SizeChangedInfo)

        MyBase.OnRenderSizeChanged(sizeInfo)
        'workaround for change label and content location make to need second sizechange event.
        If _Rearranging Then
            _Rearranging = False
            Return
        End If

        Dim newSize = sizeInfo.NewSize


        'define a min content Width + the maximum extra margin width , as above this limit Label width will remains at at max level until LabeledPanel  width decreases below this threshold
        Dim additionnalWidth = MinContentWidth + 0.1
        'Does the LabeledPanel width greater than the additionalWidth widespaced with the finally required LabelWidth and the possible extraMarginWidth?
        If newSize.Width >= MaxLabelWidth + MinContentWidth - MaxLabelWidthOffset Then

            IsStacked = False

            ' At the threshold the middle branch would give MaxLabelWidth -
            ' MaxLabelWidthOffset - 0.1, so the label width stays almost continuous across it
            ' for any offset.
            DesirableLabelWidth = MaxLabelWidth - MaxLabelWidthOffset
            'Does the LabeledPanel width greater than the additionalWidth widespaced with MinLabelWidth?

        ElseIf newSize.Width >= MinLabelWidth + MinContentWidth Then

            IsStacked = False
            ' Content keeps at least MinContentWidth beside the label.
            DesirableLabelWidth = newSize.Width - additionnalWidth

        Else
            'the LabeledPanel width is not wider than required to let Label on the same row of Content
            IsStacked = True
            ' When stacked, the label takes nearly the full width.
            DesirableLabelWidth = newSize.Width - 0.1
        End If

        ' The properties are written only when stacking or the desired width changed, so an
        ' unchanged result triggers no further layout.
        If _ReOrder Then
            ' Must be set before the writes below, since they can cause the next size change.
            _Rearranging = True
            _ReOrder = False
            If IsStacked Then
                LabelColumn = 1
                LabelRow = 0
            Else
                LabelColumn = 0
                LabelRow = 1
            End If
            ActualLabelWidth = DesirableLabelWidth
            ' Cleared once the layout pass has run, whether or not it changed the size.
            Dispatcher.BeginInvoke(DispatcherPriority.Loaded, New Action(Sub() _Rearranging = False))

        End If
    End Sub

#End Region
End Class
