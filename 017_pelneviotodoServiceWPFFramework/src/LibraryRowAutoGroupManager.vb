' Builds grouping managers for library rows. LibraryRowGroupManagerBase turns a group descriptor
' into a manager and a grid group description, taking the extractor and formatter from the
' descriptor and the ordering from the caller. LibraryRowAutoGroupManager is one shared manager
' whose group value is the row's ObservableValueBase at the path, shown by its formatted text and
' ordered by its own CompareTo.
Imports System.ComponentModel
Imports pelnevio.Common.Logging
Imports pelnevio.todoService.Behaviors
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.FieldDefinitions
Imports pelnevio.todoService.ServiceModel

Partial Public Class LibraryRowGroupManagerBase(Of TGroupData)
    Inherits DynamicGroupValueManagerBase(Of ViewModel.LibraryRowWrapper, TGroupData)
    Public Shared Function Factory(fromDescriptor As GroupDescriptionBase(Of TGroupData), compare As Func(Of TGroupData, TGroupData, Integer)) As LibraryRowGroupManagerBase(Of TGroupData)
        Return New LibraryRowGroupManagerBase(Of TGroupData)(AddressOf fromDescriptor.Reduce, AddressOf fromDescriptor.Format, compare)
    End Function
    ''' <summary>
    ''' Combines Factory with GetGroupDescription, grouping on the descriptor's DataPath under its
    ''' Label as title.
    ''' </summary>
    Public Shared Function GroupDescriptionFactory(fromDescriptor As GroupDescriptionBase(Of TGroupData), compare As Func(Of TGroupData, TGroupData, Integer)) As DynamicSubObjectGroup
        Return Factory(fromDescriptor, compare).GetGroupDescription(fromDescriptor.DataPath, fromDescriptor.Label)
    End Function

End Class
Public Class LibraryRowAutoGroupManager
    Inherits DynamicGroupValueManagerBase(Of ViewModel.LibraryRowWrapper, ObservableValueBase)
    Shared log As New LogService(NLog.LogManager.GetCurrentClassLogger)

    ''' <summary>
    ''' A Nothing value fails the type test, throws on value.Value in the Else branch and so yields
    ''' "#FormatError" after a logged warning.
    ''' </summary>
    Public Overloads Shared Function GetFormattedValue(value As ObservableValueBase) As String
        Try
            If TypeOf value Is ObservableValueBase Then
                Return value.FormattedValue
            Else
                Return value.Value.ToString
            End If
        Catch ex As Exception
            log.Warn(ex, "while Getting Formatted Value", Nothing)
            Return "#FormatError"
        End Try
    End Function

    Private Sub New()
        MyBase.New(Function(r, p) r.GetValue(p), AddressOf GetFormattedValue, Function(o1, o2) o1.CompareTo(o2))
    End Sub

    Private Shared _Instance As LibraryRowAutoGroupManager
    ''' <summary>
    ''' Created on first access and reused afterwards, so every group description built from it
    ''' shares one comparer.
    ''' </summary>
    Public Shared ReadOnly Property Instance As LibraryRowAutoGroupManager
        Get
            If _Instance Is Nothing Then
                _Instance = New LibraryRowAutoGroupManager()
            End If
            Return _Instance
        End Get
    End Property
End Class
