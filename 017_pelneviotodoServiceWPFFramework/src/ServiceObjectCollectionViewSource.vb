' A WPF collection view source for ViewServiceObject items that filters them asynchronously and
' sorts them by named property values. An item is shown only when its target's definition ID
' passes the Definitions list and, if an Expression is set, its Where clause matches the target.
' SortOrder is a comma-separated list of property names that becomes SortDescriptions, and
' Definitions is a comma-separated ID list whose setter refreshes the view. The constructor
' registers HasChanged for live filtering.
Imports System.ComponentModel
Imports System.Linq
Imports System.Windows
Imports pelnevio.Common.Logging
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Behaviors
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.ServiceModel
Imports pelnevio.todoService.Syrenia
Imports pelnevio.todoService.Syrenia.Expressions
Imports pelnevio.todoService.WPFFramework.ViewModel

Public Class ServiceObjectCollectionViewSource
       Inherits SearchableCollectionViewSourceBase(Of ViewServiceObject)

       Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

       Private _SortOrder As String
       Private _DefinitionIDs As List(Of String)

	''' <summary>
	''' returns false, ignore element
	''' returns true, default processing (may be further filtered by other filters)
	''' </summary>
	Protected Overrides Async Function _CustomMatch(objectToFilter As ViewServiceObject) As Task(Of Boolean)
           ' The definition check is synchronous and cheap, so it runs first and rejects the item
           ' before the expression is awaited.
           If Not FilterByDefinition(objectToFilter) Then Return False
           If Not Await FilterByExpression(objectToFilter) Then Return False
           Return True
       End Function

       Public Property SortOrder As String
           Get
               Return _SortOrder
           End Get
           Set(value As String)
               ' Assigning the same string again is a no-op, so the sort descriptions are only
               ' rebuilt when the order really changes.
               If _SortOrder <> value Then
                   _SortOrder = value
                   ConvertSortOrder()
               End If
           End Set
       End Property

       ''' <summary>
       ''' Existing descriptions are cleared, then each entry becomes one SortDescription on
       ''' "PropertyValue[name].Value", and a leading "!" makes it descending. Example: "Due, !Prio"
       ''' gives PropertyValue[Due].Value ascending, then PropertyValue[Prio].Value descending.
       ''' </summary>
       Private Sub ConvertSortOrder()
           Try
               SortDescriptions.Clear()

               Dim Props = Split(SortOrder, ",").Select(Function(Path) Path.Trim())

               For Each Prop In Props
                   Dim SortDirection = ListSortDirection.Ascending
                   If Left(Prop, 1) = "!" Then
                       SortDirection = ListSortDirection.Descending
                       Prop = Mid(Prop, 2)
                   End If
                   Dim Path = String.Format("PropertyValue[{0}].Value", Prop)
                   SortDescriptions.Add(New SortDescription(Path, SortDirection))
               Next
           Catch ex As Exception
               ' A failure is only logged as a warning, and any descriptions added before it stay
               ' in place.
               log.Warn(ex, "Error while applying Sort Order {0}", Function() New Object() {SortOrder})
           End Try
       End Sub

       Private Function FilterByDefinition(subject As ViewServiceObject) As Boolean
           ' A null or empty list accepts every item; otherwise the target's definition ID must
           ' equal one entry exactly, with case significant.
           Return _DefinitionIDs Is Nothing OrElse _DefinitionIDs.Count = 0 OrElse _DefinitionIDs.Contains(subject.Target.Definition.ID)
       End Function

       Public Property Definitions As String
           Get
               ' The list is created on first read, so the getter returns an empty string instead
               ' of failing on Join.
               If _DefinitionIDs Is Nothing Then _DefinitionIDs = New List(Of String)()
               Return String.Join(",", _DefinitionIDs)
           End Get
           Set(value As String)
               ' Empty segments are dropped but entries are not trimmed, so "a, b" stores " b"
               ' with its leading space. TryRefresh then reapplies the filter with the new list.
               _DefinitionIDs = value.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries).ToList()
               TryRefresh()
           End Set
       End Property


       Private Async Function FilterByExpression(subject As ViewServiceObject) As Task(Of Boolean)
           ' With no expression set, every item passes this stage.
           If Expression Is Nothing Then Return True
           Try

               ' The expression is cast to Filter and its Where clause is matched against the
               ' model object. Any exception, including a failed cast, is logged and the item is
               ' rejected.
               Return Await (DirectCast(Expression, Filter).Where.MatchAsync(subject.Target, ExpressionBase.FallbackResults.Ignore))

           Catch ex As Exception
               log.Warn(ex, "Error while Filtering by Expression", Nothing)
           End Try
           Return False
       End Function

       ''' <summary>
       ''' A dependency property, so Expression can be bound. It defaults to Nothing and has no
       ''' change callback, so setting it does not refresh the view by itself.
       ''' </summary>
       Public Shared ReadOnly ExpressionProperty As DependencyProperty =
               DependencyProperty.Register("Expression", GetType(BehaviorBase), GetType(ServiceObjectCollectionViewSource),
                                           New PropertyMetadata(Nothing))

       Public Property Expression As BehaviorBase
           Get
               Return GetValue(ExpressionProperty)
           End Get
           Set(value As BehaviorBase)
               SetValue(ExpressionProperty, value)
           End Set
       End Property

#Region "Constructors"

       Public Sub New()
           ' Registering HasChanged lets the view re-run the filter when an item's HasChanged
           ' property changes while live filtering is active.
           LiveFilteringProperties.Add("HasChanged")
       End Sub

#End Region

   End Class
