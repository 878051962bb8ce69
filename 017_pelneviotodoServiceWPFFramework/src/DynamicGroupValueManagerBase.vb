' Supplies grouping for a data grid of TItem rows through three delegates given at construction:
' one extracts a TOut value from a row and a path, one formats it, and one orders two values.
' GetGroupDescription returns a nested DynamicSubObjectGroup that calls the manager's private
' delegates to wrap each row's value in a GroupValueWrapper, and that registers the manager itself
' as its comparer. The grid then orders groups through Compare or CompareGeneric, which pass the
' wrapped values to the compare delegate. Failures are absorbed: a row that cannot be grouped gets
' an error wrapper, and a failed comparison counts as equal.
Imports System.ComponentModel
Imports pelnevio.Common.Logging
Imports NLog

Public Class DynamicGroupValueManagerBase(Of TItem, TOut)
    Implements IComparer, IComparer(Of ViewModel.GroupValueWrapper)

    Private _Compare As Func(Of TOut, TOut, Integer)
    Private _Format As Func(Of TOut, String)
    Private _GetGroupData As Func(Of TItem, String, TOut)

    Private Shared ReadOnly log As New LogService(LogManager.GetCurrentClassLogger)

    Sub New(getGroupData As Func(Of TItem, String, TOut), format As Func(Of TOut, String), compare As Func(Of TOut, TOut, Integer))
        _Compare = compare
        _Format = format
        _GetGroupData = getGroupData
    End Sub

    Public Function GetGroupDescription(path As String, title As String) As DynamicSubObjectGroup
        Return New DynamicSubObjectGroup(Me, path, title)
    End Function

    Public Class DynamicSubObjectGroup
        Inherits Xceed.Wpf.DataGrid.DataGridGroupDescription

        Private _Manager As DynamicGroupValueManagerBase(Of TItem, TOut)
        Private _Path As String

        Public Sub New(manager As DynamicGroupValueManagerBase(Of TItem, TOut), path As String, title As String)
            MyBase.New(title)
            _Path = path
            Me.SortComparer = manager
            Me.CustomSort = manager
            _Manager = manager
        End Sub

        Public Overrides Function GroupNameFromItem(item As Object, level As Integer, culture As Globalization.CultureInfo) As Object
            Try
                Dim value As TOut = _Manager._GetGroupData(CType(item, TItem), _Path)
                Return New ViewModel.GroupValueWrapper() With {
                    .Value = value,
                    .DisplayName = _Manager._Format(value)
                }
            Catch
                Return New ViewModel.GroupValueWrapper() With {.DisplayName = "#Fehler", .Value = Nothing}
            End Try
        End Function

    End Class

    Public Function CompareGeneric(x As Object, y As Object) As Integer Implements IComparer.Compare
        Try
            ' Nothing sorts before any wrapper, and two Nothings are equal; a non-wrapper argument
            ' fails the cast, is logged and compares as 0.
            If x Is Nothing Then
                If y Is Nothing Then Return 0
                Return -1
            End If
            If y Is Nothing Then Return 1
            Return Compare(DirectCast(x, ViewModel.GroupValueWrapper), DirectCast(y, ViewModel.GroupValueWrapper))
        Catch ex As Exception
            log.Warn(ex, "comparing dynamic group value", Nothing)
            Return 0
        End Try
    End Function

    Public Function Compare(x As ViewModel.GroupValueWrapper, y As ViewModel.GroupValueWrapper) As Integer Implements IComparer(Of ViewModel.GroupValueWrapper).Compare
        Try
            Compare = Me._Compare.Invoke(x.Value, y.Value)
        Catch ex As Exception
            log.Warn(ex, "Comparing GroupValueWrapper", Nothing)
            Return 0
        End Try
    End Function

End Class
