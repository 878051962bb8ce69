' Holds three ICommand dependency properties that a host sets or binds. The class creates no
' commands itself, and each slot stays Nothing until one is supplied.
Imports System.Windows
Imports System.Windows.Input
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel
Imports GalaSoft.MvvmLight.CommandWpf

Public Class SetupSelector

    ''' <summary>
    ''' Each of the three registrations defaults to Nothing, so with no binding the command is
    ''' absent rather than a command that does nothing.
    ''' </summary>
    Public Shared ReadOnly SetDefaultCommandProperty As DependencyProperty =
        DependencyProperty.Register(
            "SetDefaultCommand", GetType(ICommand), GetType(SetupSelector), New PropertyMetadata(Nothing))

    Public Shared ReadOnly SetSelectedCommandProperty As DependencyProperty =
        DependencyProperty.Register(
            "SetSelectedCommand", GetType(ICommand), GetType(SetupSelector), New PropertyMetadata(Nothing))

    Public Shared ReadOnly SaveCurrentCommandProperty As DependencyProperty =
        DependencyProperty.Register(
            "SaveCurrentCommand", GetType(ICommand), GetType(SetupSelector), New PropertyMetadata(Nothing))


    ''' <summary>
    ''' The wrappers only forward to GetValue and SetValue; bindings set the properties directly, so
    ''' any extra logic here would be bypassed.
    ''' </summary>
    Public Property SetDefaultCommand As ICommand
        Get
            Return GetValue(SetDefaultCommandProperty)
        End Get
        Set(ByVal value As ICommand)
            SetValue(SetDefaultCommandProperty, value)
        End Set
    End Property

    Public Property SetSelectedCommand As ICommand
        Get
            Return GetValue(SetSelectedCommandProperty)
        End Get
        Set(ByVal value As ICommand)
            SetValue(SetSelectedCommandProperty, value)
        End Set
    End Property

    Public Property SaveCurrentCommand As ICommand
        Get
            Return GetValue(SaveCurrentCommandProperty)
        End Get
        Set(ByVal value As ICommand)
            SetValue(SaveCurrentCommandProperty, value)
        End Set
    End Property


End Class
