' Code-behind of a timeline view that exposes bindable dependency properties for its templates,
' items and header, plus commands that move a date window. On construction it subscribes to
' SearchPattern messages sent with the "_TimelineSearch" token and, on each one, switches
' KeepItemsVisible on. The jump commands read and write two entries, "TimelineLow" and
' "TimelineHigh", of a WPFDateNavigator found as the resource "_Navigator". They shift that window
' to start on a chosen day while keeping its length.
Imports System.Windows
Imports System.Windows.Controls
Imports GalaSoft.MvvmLight.CommandWpf
Imports GalaSoft.MvvmLight.Messaging
Imports pelnevio.Common.Utilities

Public Class MaterialTimeLineItemsControl

    Sub New()


        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Messenger.Default.Register(Of SearchPattern)(Me, "_TimelineSearch", AddressOf SearchTriggered)
    End Sub

    ''' <summary>
    ''' Only messages sent with the exact token "_TimelineSearch" reach this handler. The pattern
    ''' itself is not read, and the handler only ever sets the flag to True.
    ''' </summary>
    Private Sub SearchTriggered(obj As SearchPattern)
        KeepItemsVisible = True
    End Sub

    ''' <summary>
    ''' Each wrapper property only forwards to GetValue or SetValue. Bindings, styles and animations
    ''' write the dependency property directly and skip the wrapper, so logic added to these setters
    ''' would not run for them.
    ''' </summary>
    Public Shared ReadOnly ShowDetailsProperty As DependencyProperty = DependencyProperty.Register(NameOf(ShowDetails),
                                                                                              GetType(Boolean),
                                                                                              GetType(MaterialTimeLineItemsControl),
                                                                                              New PropertyMetadata(False))
    Property ShowDetails As Boolean
        Get
            Return GetValue(ShowDetailsProperty)
        End Get
        Set(value As Boolean)
            SetValue(ShowDetailsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False; within this class it is changed only by SearchTriggered, and always to
    ''' True.
    ''' </summary>
    Public Shared ReadOnly KeepItemsVisibleProperty As DependencyProperty = DependencyProperty.Register(NameOf(KeepItemsVisible),
                                                                                              GetType(Boolean),
                                                                                              GetType(MaterialTimeLineItemsControl),
                                                                                              New PropertyMetadata(False))
    Property KeepItemsVisible As Boolean
        Get
            Return GetValue(KeepItemsVisibleProperty)
        End Get
        Set(value As Boolean)
            SetValue(KeepItemsVisibleProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ListHeaderContentProperty As DependencyProperty = DependencyProperty.Register(NameOf(ListHeaderContent),
                                                                                              GetType(Object),
                                                                                              GetType(MaterialTimeLineItemsControl),
                                                                                              New PropertyMetadata(Nothing))
    Property ListHeaderContent As Object
        Get
            Return GetValue(ListHeaderContentProperty)
        End Get
        Set(value As Object)
            SetValue(ListHeaderContentProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' No change callback is registered, so the code-behind does not react when the source is
    ''' replaced.
    ''' </summary>
    Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = DependencyProperty.Register(NameOf(ItemsSource),
                                                                                              GetType(System.Collections.IEnumerable),
                                                                                              GetType(MaterialTimeLineItemsControl),
                                                                                              New PropertyMetadata(Nothing))
    Property ItemsSource As System.Collections.IEnumerable
        Get
            Return GetValue(ItemsSourceProperty)
        End Get
        Set(value As System.Collections.IEnumerable)
            SetValue(ItemsSourceProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ListContentTemplateProperty As DependencyProperty = DependencyProperty.Register(NameOf(ListContentTemplate),
                                                                                              GetType(DataTemplate),
                                                                                              GetType(MaterialTimeLineItemsControl),
                                                                                              New PropertyMetadata(Nothing))
    Property ListContentTemplate As DataTemplate
        Get
            Return GetValue(ListContentTemplateProperty)
        End Get
        Set(value As DataTemplate)
            SetValue(ListContentTemplateProperty, value)
        End Set
    End Property

    Public Shared ReadOnly TimelineContentTemplateProperty As DependencyProperty = DependencyProperty.Register(NameOf(TimelineContentTemplate),
                                                                                              GetType(DataTemplate),
                                                                                              GetType(MaterialTimeLineItemsControl),
                                                                                              New PropertyMetadata(Nothing))
    Property TimelineContentTemplate As DataTemplate
        Get
            Return GetValue(TimelineContentTemplateProperty)
        End Get
        Set(value As DataTemplate)
            SetValue(TimelineContentTemplateProperty, value)
        End Set
    End Property

#Region "Commands"


    ''' <summary>
    ''' The lambda ignores the command parameter and always jumps to midnight of the local current
    ''' day, since DateTime.Now.Date drops the time of day.
    ''' </summary>
    ReadOnly Property JumpToTodayCommand As New RelayCommand(Of DateTime)(Sub() JumpToDateExecute(DateTime.Now.Date))
    ''' <summary>
    ''' Moves the window so it starts on obj and keeps its width. Example: low 1 March and high 8
    ''' March give a span of 7 days; jumping to 10 March sets low to 10 March and high to 17 March.
    ''' Any time of day in obj is kept, so both ends move to that time.
    ''' </summary>
    Private Sub JumpToDateExecute(obj As DateTime)
        Dim lowDate As NavigationDate = Navigator.Item("TimelineLow")

        ' The span must be measured before the low value is overwritten; measuring it afterwards
        ' would count from the new start and give the wrong width.
        Dim span As TimeSpan = Navigator("TimelineHigh").Value.Subtract(lowDate.Value) 'original increment

        Navigator("TimelineLow").Value = obj 'set low day

        ' Set high day
        Navigator("TimelineHigh").Value = obj.Add(span)
    End Sub

    ''' <summary>
    ''' Takes the target day from the command parameter, unlike JumpToTodayCommand.
    ''' </summary>
    ReadOnly Property JumpToDateCommand As RelayCommand(Of DateTime) = New RelayCommand(Of DateTime)(AddressOf JumpToDateExecute)

#End Region

    Private _Navigator As WPFDateNavigator
    Private ReadOnly Property Navigator As WPFDateNavigator
        Get
            ' The navigator is looked up through the resource tree on first use and then cached.
            ' If no resource is found, the field stays Nothing and the lookup is tried again on
            ' the next access.
            If _Navigator Is Nothing Then _Navigator = DirectCast(Me.TryFindResource("_Navigator"), WPFDateNavigator)
            Return _Navigator
        End Get
    End Property

End Class
