' Keeps a library of records for a calendar, limited to a date window from MinDate to MaxDate.
' CalendarSelector receives the visible calendar range and widens it to cover the current
' selections. It stores the result in MinDate and MaxDate, then starts a refresh. The refresh
' passes the window to the query as LibMinDate and LibMaxDate and loads matching records whose
' DocumentStatus is 1. For each row built, it sends a DateInformationMessage carrying the row's
' date field and the token given to Register. Descriptor supplies the date field name, the
' calendar template name and a reaction time.
Imports System.Windows
Imports System.Xml.Serialization
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.ServiceModel
Imports pelnevio.todoService.Syrenia.Expressions
Imports pelnevio.todoService.ViewModel
Imports NLog

Namespace ViewModel
    Public Class ViewDateRangeLibrary
        Inherits ViewSubObjectLibrary
        Implements IDateInformationProvider

        <XmlType("DateLibrary")>
        Public Class Descriptor
            Inherits LibraryDescriptorBase(Of ViewDateRangeLibrary)
            Public Sub New()
                MyBase.New()
                ' ReactionTime defaults to 500. The template name starts empty, which the getter
                ' maps to the default template.
                ReactionTime = 500
                _DateTemplateName = ""
            End Sub

            <XmlAttribute>
            Public Property ReactionTime As Integer
            <XmlAttribute>
            Public Property DateKey As String

            Private _DateTemplateName As String
            <XmlAttribute("DateTemplate")>
            Public Property DateTemplateName As String
                Get
                    ' In VB, Nothing compares equal to "", so both an empty name and a name set to
                    ' Nothing fall back to _DefaultCalendarDateTemplate.
                    If _DateTemplateName = "" Then
                        Return "_DefaultCalendarDateTemplate"
                    Else
                        Return _DateTemplateName
                    End If
                End Get
                Set(value As String)
                    _DateTemplateName = value
                End Set
            End Property
        End Class

        Protected Overrides Function _GetExpression() As RootExpression
            Dim basExp = MyBase._GetExpression()
            If basExp IsNot Nothing Then log.Debug("Expression created by DateLib:" & basExp.ToString, Nothing)
            Return basExp
        End Function

        Public ReadOnly Property DateTemplate As DataTemplate
            Get
                ' The cast assumes FromDescriptor is this library's own Descriptor type.
                Return WPFServiceLocator.TryGetDataTemplate(DirectCast(FromDescriptor, Descriptor).DateTemplateName, Nothing)
            End Get
        End Property

        Shared ReadOnly log As LogService = New LogService(LogManager.GetCurrentClassLogger)

        Private _SelectionHandler As IDateSelectionHandler
        Public ReadOnly Property SelectionHandler As IDateSelectionHandler
            Get
                ' The selector is created on first access. Its constructor reads Selections, so
                ' selector and library share the same DateRanges instance.
                If _SelectionHandler Is Nothing Then _SelectionHandler = New CalendarSelector(Me)
                Return _SelectionHandler
            End Get
        End Property
        Public ReadOnly Property SelectedDates As IEnumerable(Of Date)
            Get
                Return Selections.GetDates
            End Get
        End Property
        Public ReadOnly Property Selections As DateRanges
            Get
                If _Selections Is Nothing Then
                    ' The default selection runs from the Monday of the current week to four days
                    ' later, so a Wednesday gives Monday through Friday.
                    Dim first = DateExtensions.StartOfWeek(Now, DayOfWeek.Monday)
                    Dim last = first.AddDays(4)
                    _Selections = New DateRanges(first, last)
                End If
                Return _Selections
            End Get
        End Property
        Private _Selections As DateRanges
        Public Class CalendarSelector
            Inherits DefaultMouseSelector

            Public Sub New(ByVal source As ViewDateRangeLibrary)
                MyBase.New()
                _Source = source
                Me.Selections = _Source.Selections
            End Sub
            Private _Source As ViewDateRangeLibrary
            Public Overrides Sub Visible(ByVal lowestDate As Date, ByVal highestDate As Date)
                ' MinDate becomes the earlier of the visible start and the first range's start;
                ' with no ranges the visible start is used. For example, if the visible range
                ' begins on day 3 and the first selection begins on day 1, MinDate is day 1.
                If (Selections.Ranges.Count = 0) OrElse lowestDate < Selections.FirstRange.BeginDate Then
                    _Source.MinDate = lowestDate
                Else
                    _Source.MinDate = Selections.FirstRange.BeginDate
                End If

                ' MaxDate mirrors this and takes the later of the visible end and the last range's
                ' end.
                If (Selections.Ranges.Count = 0) OrElse highestDate > Selections.LastRange.EndDate Then
                    _Source.MaxDate = highestDate
                Else
                    _Source.MaxDate = Selections.LastRange.EndDate
                End If
                ' The refresh is started but not awaited, so Visible returns before loading
                ' finishes.
                _Source.RefreshAsync(Nothing)
            End Sub
        End Class

        ''' <summary>
        ''' Field initializers run in declaration order, so _MaxDate starts equal to this _MinDate
        ''' value.
        ''' </summary>
        Private _MinDate As Date = Now
        Public Property MinDate As Date
            Get
                Return _MinDate
            End Get
            Set(value As Date)
                MyBase.Set(Function() MinDate, _MinDate, value)
            End Set
        End Property

        Private _MaxDate As Date = _MinDate
        Public Property MaxDate As Date
            Get
                Return _MaxDate
            End Get
            Set(value As Date)
                MyBase.Set(Function() MaxDate, _MaxDate, value)
            End Set
        End Property

        Public ReadOnly Property DateInfoAsync(ByVal d As Date) As IAsyncValue(Of Object) Implements IDateInformationProvider.DateInfoAsync
            Get
                Throw New NotImplementedException
            End Get
        End Property

        Protected Overrides ReadOnly Property QueryParameters As Dictionary(Of String, Object)
            Get
                ' Each read adds the current window before returning the base dictionary, so the
                ' query always sees the latest MinDate and MaxDate.
                AddParameter("LibMinDate", MinDate)
                AddParameter("LibMaxDate", MaxDate)
                Return MyBase.QueryParameters
            End Get
        End Property

        Public Sub New(ByVal desc As ViewModelDescriptorBase)
            MyBase.New(desc)
        End Sub

        ''' <summary>
        ''' Loads the current records of the MinDate..MaxDate window into Objects (rows already there
        ''' are replaced by their loaded version), then refreshes as the base does.
        ''' </summary>
        Protected Overrides Async Function _RefreshAsync() As Task(Of Boolean)
            ' Before the base refresh, records matching the library expression are loaded,
            ' restricted to DocumentStatus 1. Calling _GetExpression also writes that expression
            ' to the debug log.
            Await DirectCast(Objects, LibraryCollection).Loader.StartLoadingMissingItems($"(({_GetExpression()}) AND (c._INF.DocumentStatus = 1))")
            Return Await MyBase._RefreshAsync()
        End Function
        Protected Overrides Async Function _MakeCustomerViewsAsync(source As ServiceObject) As Task(Of IEnumerable(Of LibraryRowWrapper))
            Dim result = Await MyBase._MakeCustomerViewsAsync(source)
            For Each item In result
                ' The row's DateKey field is converted to a date with its time dropped. _Token is
                ' Nothing until Register has been called.
                DateInformationMessage.Send(CDate(item.GetValue(DirectCast(FromDescriptor, Descriptor).DateKey).Value).Date, item, _Token)
            Next
            Return result
        End Function

        Private _Token As String
        Public Function Register(ByVal token As String) As Boolean Implements IDateInformationProvider.Register
            ' Keeps only the latest token for later messages and always reports success.
            _Token = token
            Return True
        End Function
    End Class
End Namespace
