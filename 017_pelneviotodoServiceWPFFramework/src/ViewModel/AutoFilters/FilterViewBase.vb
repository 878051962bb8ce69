' Base for one column's filter. It holds the provider and the PathInfo of the column, plus an
' Expression text. Match lets every value through while the filter is ignored. Otherwise a
' non-empty Expression is compiled with Flee against the value wrapped by
' FilterValueWrapperBase.Wrap, and an empty one falls back to the subclass's _Match. Every change
' of Expression registers the filter through SourceProvider.FilterManager.SetFilter. Subclasses
' that set _NeedsValues receive column values through GotValue after LoadFilterCommand runs
' RequestValueLoading. Closing the choices calls SetExpression.
Imports Flee.PublicTypes
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.Common.Logging
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.WPFFramework.ViewModel.AutoFilters.Wrappers

Namespace ViewModel.AutoFilters
Public MustInherit Class FilterViewBase
    Inherits ViewModelBase
    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)

    Public Sub New(provider As IDataGridPropertyProvider, path As PathInfo)
        SourceProvider = provider
        SourcePath = path
    End Sub

    Protected _NeedsValues As Boolean = False
    Private _LoadFilterCommand As Windows.Input.ICommand = New RelayCommand(AddressOf CallValueLoader)
    Public ReadOnly Property LoadFilterCommand As Windows.Input.ICommand
        Get
            Return _LoadFilterCommand
        End Get
    End Property

    Private _IsStatic As Boolean = False
    Public Property IsStatic() As Boolean
        Get
            Return _IsStatic
        End Get
        Set(ByVal value As Boolean)
            _IsStatic = value
        End Set
    End Property

    ''' <summary>
    ''' Handler of LoadFilterCommand; the Task from RequestValueLoading is not awaited.
    ''' </summary>
    Private Sub CallValueLoader()
        If _NeedsValues Then
            Call RequestValueLoading()
        Else
            log.Debug("Filter does not need Values")
        End If
    End Sub

    Private _ChoicesOpen As Boolean
    Public Property ChoicesOpen As Boolean
        Get
            Return _ChoicesOpen
        End Get
        Set(value As Boolean)
            ' Only the change to closed rebuilds the expression, so opening the choices leaves the
            ' current filter in place.
            If [Set](Function() ChoicesOpen, _ChoicesOpen, value) Then
                If Not _ChoicesOpen Then
                    SetExpression()
                End If
            End If
        End Set
    End Property

    Friend Overridable Sub SetExpression()

    End Sub

    Public Overridable Sub GotValue(v As Object)

    End Sub

    Protected _SourceDefinition As DefinitionFieldBase
    Public ReadOnly Property SourceDefinition As DefinitionFieldBase
        Get
            Return _SourceDefinition
        End Get
    End Property

    Public SourcePath As PathInfo

    Public Property SourceProvider As IDataGridPropertyProvider

    Private _ID As String = ""
    Public ReadOnly Property ID As String
        Get
            ' Created on first use and then kept, so the filter keeps one stable key in
            ' AutoFilter.ActiveFilters.
            If _ID = "" Then _ID = Guid.NewGuid.ToString
            Return _ID
        End Get
    End Property

    Public ReadOnly Property IsIgnored As Boolean
        Get
            ' A non-blank expression is never ignored. Only spaces are trimmed, so "   " counts as
            ' blank, and the decision then falls to _IsIgnored, which is True unless overridden.
            If Expression.Trim(" "c) <> "" Then Return False
            Return _IsIgnored()
        End Get
    End Property

    Private _ClearCommand As Windows.Input.ICommand = New RelayCommand(AddressOf Me.Clear)

    Public ReadOnly Property ClearCommand As Windows.Input.ICommand
        Get
            Return _ClearCommand
        End Get
    End Property
    ''' <summary>
    ''' The subclass reset runs first. If it already emptied Expression (as InputTextFilterBase does
    ''' through UserText), the assignment below finds no change, and the filter is not reported a
    ''' second time.
    ''' </summary>
    Public Sub Clear()
        _Clear()
        Expression = ""
    End Sub

    Protected Overridable Sub _Clear()

    End Sub

    Protected Overridable Function _IsIgnored() As Boolean
        Return True
    End Function

    Public Function Match(value As Object) As Boolean
        Return IsIgnored OrElse MatchNow(value)
    End Function

    Private Function MatchNow(value As Object) As Boolean
        ' When an expression is set, it replaces _Match rather than being combined with it.
        If Expression <> "" Then
            Return _MatchExpression(value)
        Else
            Return _Match(value)
        End If
    End Function

    ''' <summary>
    ''' A new context is built for each value because the wrapper type depends on the value. Names
    ''' in the expression resolve to the wrapper's public members, so IsLike("ab*") on a String
    ''' value calls StringFilterWrapper.IsLike.
    ''' </summary>
    Protected Function CompileExpression(value As Object) As IDynamicExpression
        Dim wrapper = FilterValueWrapperBase.Wrap(value)
        Dim context As New ExpressionContext(wrapper)
        Return context.CompileDynamic(Expression)
    End Function
    Protected Function _MatchExpression(value As Object) As Boolean
        ' Any failure counts as no match: an unsupported value type that Wrap rejects, a member
        ' the wrapper lacks, or a result that is not Boolean. Each one is logged as a warning.
        Try
            Return CBool(CompileExpression(value).Evaluate)
        Catch ex As Exception
            log.Warn(ex, "Error while Matching Expression")
            Return False
        End Try
    End Function

    Private _Expression As String = ""

    Public Property Expression As String
        Get
            Return _Expression
        End Get
        Set(value As String)
            ' With no provider (as in NoFilter) the value is stored but not reported anywhere.
            If [Set](Function() Expression, _Expression, value) AndAlso SourceProvider IsNot Nothing Then
                SourceProvider.FilterManager.SetFilter(Me)
            End If
        End Set
    End Property

    Public Enum DateFilterModes
        <ComponentModel.Description("Bis zum")> Before
        <ComponentModel.Description("Ab dem")> After
        <ComponentModel.Description("Zwischen")> Between
        <ComponentModel.Description("Nicht filtern")> None
    End Enum

    Public Enum SelectionChoices
        <ComponentModel.Description("Diesen Wert Ignorieren")> Ignore
        <ComponentModel.Description("Dieser Wert muss enthalten sein")> MustContain
        <ComponentModel.Description("Dieser Wert darf nicht enthalten sein")> MustNotContain
    End Enum

    Public MustOverride Function _Match(value As Object) As Boolean

    Protected _IsExpressionVisible As Boolean = True
    Public ReadOnly Property IsExpressionVisible As Boolean
        Get
            Return _IsExpressionVisible
        End Get
    End Property

    Protected Overridable Async Function RequestValueLoading() As Task(Of Boolean)
        If Not _NeedsValues Then Return True
        log.Debug("Filter needs Values - Loading...")
        If SourceProvider IsNot Nothing Then
            Await SourceProvider.RequestPropertiesAsync({SourcePath.Path}, AddressOf GotValue)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Refreshes the grid directly, without going through FilterManager, so ActiveFilters and
    ''' FilterStatus are left as they are.
    ''' </summary>
    Protected Async Sub TriggerFilter()
        If SourceProvider IsNot Nothing AndAlso SourceProvider.FilterHandler IsNot Nothing Then
            Await SourceProvider.FilterHandler.RefreshAsync(Nothing)
        End If
    End Sub
End Class
End Namespace
