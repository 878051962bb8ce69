' Stands for the whole auto-filter of a grid rather than one column. It passes no path to the
' base, takes the provider's AutoFilter, hides the expression and accepts every value. Its command
' clears all filters at once.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Syrenia.Expressions

Namespace ViewModel.AutoFilters
    Public Class FilterManager
        Inherits FilterViewBase

        Public Sub New(provider As IDataGridPropertyProvider)
            MyBase.New(provider, Nothing)

            _ManagedFilter = provider.FilterManager
            _IsExpressionVisible = False
        End Sub

        Public ReadOnly Property ManagedFilter As AutoFilter
            Get
                Return _ManagedFilter
            End Get
        End Property

        Public Overrides Function _Match(value As Object) As Boolean
            Return True
        End Function

        Private _ManagedFilter As AutoFilter

        ''' <summary>
        ''' The lambda reads ManagedFilter only when the command runs, so it sees the AutoFilter
        ''' that the constructor assigns after field initializers run.
        ''' </summary>
        Private _ClearFilterCommand As ICommand = New RelayCommand(
            Sub()
                ManagedFilter.ClearAll()
            End Sub)

        Public ReadOnly Property ClearFilterCommand As ICommand
            Get
                Return _ClearFilterCommand
            End Get

        End Property
    End Class
End Namespace
