' Callback and provider contracts shared by the controls. Several members take the (sender, args)
' event-handler shape, so an implementer's method can be attached directly to WPF or collection
' events. Other members expose edit and view templates, per-date data delivered through an async
' value, statistic segments, and tool view-model state.
Imports System.Collections.Specialized
Imports System.Windows

Public Interface IAutoFireTextBoxHandler
	Sub TextBoxAutoFired(sender As Object, e As TextBoxAutoFiredEventArgs)
	Sub TextBoxSpecialKeyStroke(sender As Object, e As AutoFireSpecialKeyEventArgs)
End Interface

Public Interface IColumnHandler
	''' <summary>
	''' Matches the NotifyCollectionChangedEventHandler signature, so it can subscribe to a column
	''' collection's CollectionChanged.
	''' </summary>
	Sub OnColumnCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
End Interface

Public Interface IDateInformationProvider
	Function Register(token As String) As Boolean
	''' <summary>
	''' The information for one date, loaded or delivered later through the async value.
	''' </summary>
	Default ReadOnly Property DateInfoAsync(d As Date) As pelnevio.Common.Utilities.IAsyncValue(Of Object)
End Interface

Public Interface ISizeReciever
	''' <summary>
	''' Matches the SizeChangedEventHandler signature, so it can be attached to an element's
	''' SizeChanged event.
	''' </summary>
	Sub OnSizeChanged(sender As Object, e As SizeChangedEventArgs)
End Interface

Public Interface IStatSource
	Function GetCountSegment(Optional SumProperty As Object = Nothing) As StatisticViewBase
	ReadOnly Property IsNumeric As Boolean
End Interface

Public Interface IToolViewModel
	Property IsSelected As Boolean
	ReadOnly Property Title As String
	ReadOnly Property Icon As String
End Interface

Public Interface IUserTemplateProvider
	ReadOnly Property EditTemplate As DataTemplate
	ReadOnly Property ViewTemplate As DataTemplate
End Interface
