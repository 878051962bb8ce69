' Templated WPF control that keeps a date window from BeginDate to EndDate and exposes it to its
' default style, along with a collection view over ItemsSource. The window's length in days is
' held between MinDays and MaxDays by moving BeginDate only. A change to either end runs
' CheckDateSpan, which re-coerces BeginDate through FlattenBeginDate and the Offset property.
' JumpToDate and JumpToEndDate, also reachable through RelayCommands, slide both ends by the same
' whole number of days. ItemView is rebuilt whenever ItemsSource changes and is announced through
' PropertyChanged. The file also holds three button classes that mainly redirect default-style
' lookup to their own types.
Imports pelnevio.Common.Utilities
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.CommandWpf
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows

Public Class HierarchicalTimeLinePanel
    Inherits Controls.Control
    Implements ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' ItemView is a plain property rather than a dependency property, so this event is how
    ''' bindings in the template learn that it changed.
    ''' </summary>
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Sub RaisePropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))
    End Sub

    ''' <summary>
    ''' Set in OnApplyTemplate from the template part named _MyTreeView; it stays Nothing until a
    ''' template is applied, or when the template lacks that part.
    ''' </summary>
    Private MyTreeView As TreeView
    Sub New()

    End Sub

    Public Sub JumpToDate(targetDate As DateTime)
        ' TimeSpan.Days drops the fractional day toward zero, so a target 9.5 days after BeginDate
        ' gives a shift of 9.
        Dim shiftDays = targetDate.Subtract(BeginDate).Days

        ' BeginDate is set first, so CheckDateSpan runs once with the new BeginDate and the old
        ' EndDate before EndDate follows; if that interim span falls outside MinDays..MaxDays,
        ' BeginDate is coerced at that point.
        BeginDate = BeginDate.AddDays(shiftDays)
        EndDate = EndDate.AddDays(shiftDays)
    End Sub

    Public Sub JumpToEndDate(targetDate As DateTime)
        ' Same shift as JumpToDate, but measured so that EndDate rather than BeginDate lands on
        ' the target's day.
        Dim shiftDays = targetDate.Subtract(EndDate).Days

        BeginDate = BeginDate.AddDays(shiftDays)
        EndDate = EndDate.AddDays(shiftDays)
    End Sub

    ''' <summary>
    ''' Command wrappers so the template can bind buttons to the jumps, passing the target date as
    ''' the command parameter.
    ''' </summary>
    Dim _JumpToDateCommand As New RelayCommand(Of DateTime)(AddressOf JumpToDate)
    ReadOnly Property JumpToDateCommand As RelayCommand(Of DateTime)
        Get
            Return _JumpToDateCommand
        End Get
    End Property

    Dim _JumpToEndDateCommand As New RelayCommand(Of DateTime)(AddressOf JumpToEndDate)
    ReadOnly Property JumpToEndDateCommand As RelayCommand(Of DateTime)
        Get
            Return _JumpToEndDateCommand
        End Get
    End Property

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()

        ' GetTemplateChild returns Nothing when the applied template has no element by that name.
        MyTreeView = GetTemplateChild("_MyTreeView")

    End Sub

    Public Sub ToggleExpandAll(bValue As Boolean)
        ' Does nothing before a template supplying the tree view has been applied.
        If MyTreeView IsNot Nothing Then
            Functions.ExpandAll(MyTreeView, bValue)
        End If
    End Sub

    Shared Sub New()
        ' Makes WPF look up this control's default style under its own type key rather than
        ' Control's.
        DefaultStyleKeyProperty.OverrideMetadata(GetType(HierarchicalTimeLinePanel), New FrameworkPropertyMetadata(GetType(HierarchicalTimeLinePanel)))
    End Sub

    ''' <summary>
    ''' Returns a new red brush on every read.
    ''' </summary>
    Public ReadOnly Property TestBG As Media.SolidColorBrush
        Get
            Return New Media.SolidColorBrush(Media.Colors.Red)
        End Get
    End Property


    Public Shared ReadOnly ItemTemplateProperty As DependencyProperty = DependencyProperty.Register("ItemTemplate",
                                                                                                             GetType(DataTemplate),
                                                                                                             GetType(HierarchicalTimeLinePanel),
                                                                                                             New PropertyMetadata(Nothing))

    Public Property ItemTemplate As DataTemplate
        Get
            Return GetValue(ItemTemplateProperty)
        End Get
        Set(ByVal value As DataTemplate)
            SetValue(ItemTemplateProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ItemTemplateSelectorProperty As DependencyProperty = DependencyProperty.Register("ItemTemplateSelector",
                                                                                                                    GetType(DataTemplateSelector),
                                                                                                                    GetType(HierarchicalTimeLinePanel),
                                                                                                                    New PropertyMetadata(Nothing))

    Public Property ItemTemplateSelector As DataTemplateSelector
        Get
            Return GetValue(ItemTemplateSelectorProperty)
        End Get
        Set(ByVal value As DataTemplateSelector)
            SetValue(ItemTemplateSelectorProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource",
                                                                                                           GetType(IEnumerable),
                                                                                                           GetType(HierarchicalTimeLinePanel),
                                                                                                           New PropertyMetadata(AddressOf ItemsSourcePropertyChanged))


    Public Property ItemsSource As IEnumerable
        Get
            Return GetValue(ItemsSourceProperty)

        End Get
        Set(ByVal value As IEnumerable)
            SetValue(ItemsSourceProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Static change callback that forwards to the instance, so ItemView follows the new
    ''' collection.
    ''' </summary>
    Private Shared Sub ItemsSourcePropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
            DirectCast(d, HierarchicalTimeLinePanel).GetItemView()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Cached view; the ItemView getter builds it on first read if no ItemsSource change has done
    ''' so yet.
    ''' </summary>
    Dim _ItemView As ComponentModel.ICollectionView
    ReadOnly Property ItemView As ComponentModel.ICollectionView
        Get
            If _ItemView Is Nothing Then GetItemView()
            Return _ItemView
        End Get
    End Property


    Private Sub GetItemView()
        ' When ItemsSource is cleared, ItemView becomes Nothing and PropertyChanged is raised
        ' only if a view was shown before.
        Dim hadView = Me._ItemView IsNot Nothing
        Me._ItemView = Nothing

        ' GetDefaultView hands back the one default view WPF keeps per collection, so sorting or
        ' filtering applied to it is seen by every other control that shows the same collection
        ' through its default view.
        Me._ItemView = CollectionViewSource.GetDefaultView(ItemsSource)

        If _ItemView IsNot Nothing OrElse hadView Then
            RaisePropertyChanged("ItemView")
        End If
    End Sub

    ''' <summary>
    ''' Lets callers rebuild and re-announce ItemView without assigning a new ItemsSource.
    ''' </summary>
    Public Sub UpdateView()
        GetItemView()
    End Sub

    ''' <summary>
    ''' The default is today's date at the moment the type is first initialised, not when each panel
    ''' is created. Every value set passes through FlattenBeginDate, and every change runs
    ''' CheckDateSpan.
    ''' </summary>
    Public Shared ReadOnly BeginDateProperty As DependencyProperty = DependencyProperty.Register("BeginDate",
                                                                                                       GetType(DateTime),
                                                                                                       GetType(HierarchicalTimeLinePanel),
                                                                                                       New PropertyMetadata(Date.Now.Date,
                                                                         AddressOf CheckDateSpan,
                                                                         AddressOf FlattenBeginDate))

    Public Property BeginDate As DateTime
        Get
            Return GetValue(BeginDateProperty)

        End Get
        Set(ByVal value As DateTime)
            SetValue(BeginDateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' No coercion: MinDays is used as given, with a default of 1.
    ''' </summary>
    Public Shared ReadOnly MinDaysProperty As DependencyProperty = DependencyProperty.Register("MinDays",
                                                                                                            GetType(Integer),
                                                                                                            GetType(HierarchicalTimeLinePanel),
                                                                                                            New PropertyMetadata(1))

    Public Property MinDays As Integer
        Get
            Return GetValue(MinDaysProperty)

        End Get
        Set(ByVal value As Integer)
            SetValue(MinDaysProperty, value)
        End Set
    End Property

    Public Shared ReadOnly MaxDaysProperty As DependencyProperty = DependencyProperty.Register("MaxDays",
                                                                                                           GetType(Integer),
                                                                                                           GetType(HierarchicalTimeLinePanel),
                                                                                                           New PropertyMetadata(365,
                                                                           Nothing,
                                                                           AddressOf CoerceMaxDaysProperty))

    ''' <summary>
    ''' Clamps MaxDays to 7..1825 days (five 365-day years): 3 becomes 7, 2000 becomes 1825, and 90
    ''' stays 90.
    ''' </summary>
    Private Shared Function CoerceMaxDaysProperty(d As DependencyObject, baseValue As Object) As Object
        If CInt(baseValue) < 7 Then
            Return 7
        ElseIf CInt(baseValue) > 365 * 5 Then
            Return 365 * 5
        Else
            Return CInt(baseValue)
        End If
    End Function

    Public Property MaxDays As Integer
        Get
            Return GetValue(MaxDaysProperty)
        End Get
        Set(ByVal value As Integer)
            SetValue(MaxDaysProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The default ends the day before the same day three months after type initialisation. EndDate
    ''' has no coerce callback, so a span outside the limits is corrected by moving BeginDate
    ''' instead.
    ''' </summary>
    Public Shared ReadOnly EndDateProperty As DependencyProperty = DependencyProperty.Register("EndDate",
                                                                                                       GetType(DateTime),
                                                                                                       GetType(HierarchicalTimeLinePanel),
                                                                                                       New PropertyMetadata(Date.Now.Date.AddMonths(3).AddDays(-1),
                                                                                 AddressOf CheckDateSpan))

    ''' <summary>
    ''' Number of days BeginDate must move to bring the span back inside MinDays..MaxDays: positive
    ''' when the span is too long, negative when too short, and 0 when it is within range. With
    ''' MaxDays 365 and a 400-day span it is 35; with MinDays 7 and a 3-day span it is -4. It reads
    ''' the span from the values BeginDate and EndDate currently hold, and TotalDays, a Double, is
    ''' converted to Integer on return.
    ''' </summary>
    Friend ReadOnly Property Offset As Integer
        Get
            If MinDays <= DaySpan.TotalDays Then
                If MaxDays >= DaySpan.TotalDays Then
                    Return 0
                Else
                    Return DaySpan.TotalDays - MaxDays
                End If
            Else
                Return DaySpan.TotalDays - MinDays
            End If
        End Get
    End Property

    ''' <summary>
    ''' Shared by BeginDate and EndDate, this re-runs coercion of BeginDate, which is the only
    ''' property with a coerce callback.
    ''' </summary>
    Private Shared Sub CheckDateSpan(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        With DirectCast(d, HierarchicalTimeLinePanel)
            ' Example: with BeginDate on day 0, setting EndDate to day 400 with MaxDays 365 gives
            ' a span of 400, so BeginDate is re-coerced to day 35 and the span becomes 365.
            If .DaySpan.TotalDays > .MaxDays OrElse .DaySpan.TotalDays < .MinDays Then
                d.CoerceValue(BeginDateProperty)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Coerce callback for BeginDate: shifts the requested value by Offset and keeps only its date
    ''' part. Offset is computed from the value BeginDate currently holds, not from baseValue.
    ''' </summary>
    Private Shared Function FlattenBeginDate(d As DependencyObject, baseValue As Object) As Object
        With DirectCast(d, HierarchicalTimeLinePanel)
            Dim CurrDate = CType(baseValue, DateTime)
            CurrDate = CurrDate.AddDays(.Offset)

            Return CurrDate.Date()
        End With
    End Function

    Public Property EndDate As DateTime
        Get
            Return GetValue(EndDateProperty)

        End Get
        Set(ByVal value As DateTime)
            SetValue(EndDateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Negative when EndDate precedes BeginDate, which CheckDateSpan then treats as shorter than
    ''' MinDays.
    ''' </summary>
    ReadOnly Property DaySpan As TimeSpan
        Get
            Return EndDate.Subtract(BeginDate)
        End Get
    End Property

    ''' <summary>
    ''' The value Helpers.RandomDate returns for the range from five days before to five days after
    ''' BeginDate, recomputed on each read.
    ''' </summary>
    ReadOnly Property RandomTestDate As Date
        Get
            Return Helpers.RandomDate(BeginDate.AddDays(-5), BeginDate.AddDays(5))
        End Get
    End Property
End Class

''' <summary>
''' Besides CheckedTemplate, this class only points default-style lookup at its own type.
''' </summary>
Public Class IconToggleButton
    Inherits IconToggleButtonBase

    Public Sub New()

    End Sub

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(IconToggleButton), New FrameworkPropertyMetadata(GetType(IconToggleButton)))
    End Sub

    ''' <summary>
    ''' The content template shown while the button is checked (its default style switches to it);
    ''' ContentTemplate is shown otherwise.
    ''' </summary>
    Public Shared ReadOnly CheckedTemplateProperty As DependencyProperty = DependencyProperty.Register("CheckedTemplate", GetType(DataTemplate), GetType(IconToggleButton), New PropertyMetadata(Nothing))
    Public Property CheckedTemplate As DataTemplate
        Get
            Return CType(GetValue(CheckedTemplateProperty), DataTemplate)
        End Get
        Set(value As DataTemplate)
            SetValue(CheckedTemplateProperty, value)
        End Set
    End Property

End Class

''' <summary>
''' Keeps RepeatButton's behaviour and only points default-style lookup at its own type.
''' </summary>
Public Class IconRepeatButton
    Inherits RepeatButton

    Public Sub New()

    End Sub

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(IconRepeatButton), New FrameworkPropertyMetadata(GetType(IconRepeatButton)))
    End Sub
End Class

''' <summary>
''' Keeps MaterialButton's behaviour and only points default-style lookup at its own type.
''' </summary>
Public Class IconButton
    Inherits Xceed.Wpf.Toolkit.MaterialButton

    Sub New()

    End Sub

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(IconButton), New FrameworkPropertyMetadata(GetType(IconButton)))
    End Sub

End Class
