' Describes a date filter for a column as a mode (none, after, before or between) with a lower and
' an upper date, both starting at today. SetExpression turns that state into the expression text
' and FormattedFilter into a German label. Changing a date or the mode does not rebuild either
' one; both follow the state only after SetExpression runs.
Imports System.Windows.Controls
Imports GalaSoft.MvvmLight
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.Syrenia.Expressions

Namespace ViewModel.AutoFilters
    Public Class DateFilter
        Inherits FilterViewBase

        ''' <summary>
        ''' Nothing in this class reads or writes this field; FormattedFilter builds its text on
        ''' each read.
        ''' </summary>
        Private _FormattedFilter As String

        Public Sub New(def As DefinitionDateTime, provider As IDataGridPropertyProvider, path As PathInfo)
            MyBase.New(provider, path)

            _SourceDefinition = def

            _HigherDate = Now.Date
            _LowerDate = Now.Date
        End Sub

        Public ReadOnly Property FormattedFilter As String
            Get
                ' The labels mean "from", "until" and "between … and"; dates use the current
                ' culture's short date format.
                If Mode = DateFilterModes.None Then
                    Return ""
                ElseIf Mode = DateFilterModes.After Then
                    Return $"Ab dem {LowerDate.ToShortDateString}"
                ElseIf Mode = DateFilterModes.Before Then
                    Return $"Bis zum {HigherDate.ToShortDateString}"
                ElseIf Mode = DateFilterModes.Between Then
                    Return $"Zwischen {LowerDate.ToShortDateString} und {HigherDate.ToShortDateString}"
                Else
                    Return ""
                End If
            End Get
        End Property

        ''' <summary>
        ''' Each date is quoted, and Between separates its two arguments with a semicolon. For
        ''' example, Between with 1 March and 31 March in a day-first culture gives
        ''' Between("01.03.2024";"31.03.2024"). Mode None, or any other value, gives an empty
        ''' expression.
        ''' </summary>
        Friend Overrides Sub SetExpression()
            Dim lower = $"""{LowerDate.ToShortDateString}"""
            Dim higher = $"""{HigherDate.ToShortDateString}"""

            If Mode = DateFilterModes.After Then
                Expression = $"After({lower})"
            ElseIf Mode = DateFilterModes.Before Then
                Expression = $"Before({higher})"
            ElseIf Mode = DateFilterModes.Between Then
                Expression = $"Between({lower};{higher})"
            Else
                Expression = ""
            End If

            ' The date and mode setters only notify their own property, so the label is refreshed
            ' here after the expression is rebuilt.
            RaisePropertyChanged(Function() FormattedFilter)
        End Sub

        Protected Overrides Sub _Clear()
            ' Only the mode is reset; both dates keep their values for the next time a mode is
            ' chosen.
            Mode = DateFilterModes.None

            RaisePropertyChanged(Function() FormattedFilter)
        End Sub

        Public Property HigherDate As Date
            Get
                Return _HigherDate
            End Get
            Set(value As Date)
                [Set](Function() HigherDate, _HigherDate, value)

            End Set
        End Property
        Public Property LowerDate As Date
            Get
                Return _LowerDate
            End Get
            Set(value As Date)
                [Set](Function() LowerDate, _LowerDate, value)
            End Set
        End Property

        Public Property Mode As DateFilterModes
            Get
                Return _Mode
            End Get
            Set(value As DateFilterModes)
                [Set](Function() Mode, _Mode, value)
            End Set
        End Property

        Private _HigherDate As Date
        Private _LowerDate As Date
        Private _Mode As DateFilterModes = DateFilterModes.None


        Public Overrides Function _Match(value As Object) As Boolean
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
