' Wraps an Xceed data grid group together with a source object so scripts can act on both.
' FromValues builds the wrapper from a two-element array. Script commands call the named function
' in the client's script engine with the wrapper itself as argument.
Imports System
Imports pelnevio.Common
Imports Xceed.Wpf.DataGrid

Namespace ViewModel

    Public Class DataGridGroupWrapper
        Inherits pelnevio.Common.WPFControls.ConfirmableViewModelBase

        Public ReadOnly Property Group As Group

        Public ReadOnly Property Source As Object

        Private Sub New(group As Group, source As Object)
            MyBase.New(CType(Nothing, pelnevio.todoService.ViewModel.ViewModelDescriptorBase))
            _Group = group
            _Source = source
        End Sub

        Friend Shared Function FromValues(values As Object()) As DataGridGroupWrapper
            ' values(0) must be a Group or the cast throws; values(1) is kept as it is.
            Return New DataGridGroupWrapper(CType(values(0), Xceed.Wpf.DataGrid.Group), values(1))
        End Function

        Protected Overrides Sub _OnRunScriptCommand(functionName As String)
            ' The call is not awaited, so this method returns before the script completes.
            WPFServiceLocator.ClientEnvironment.Script.Resource.Engine.CallAsync(functionName, Me)
        End Sub

    End Class

End Namespace
