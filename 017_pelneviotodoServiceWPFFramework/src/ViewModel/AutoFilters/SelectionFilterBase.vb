' Holds a column filter built from a fixed list of choices. Each choice is wrapped in a
' ChoiceSelection whose Selection is Ignore, MustContain or MustNotContain, and SetExpression
' turns the selected entries into a filter expression string. MatchEntries is filled from the
' definition choices on first access, and AddChoice appends a choice only if its value is not
' present yet. Users flip entries with each entry's ToggleCommand and apply them with
' ApplyChoicesCommand, which calls SetExpression; _Clear resets every entry to Ignore. Subclasses
' set _MultiSelection and _AsString, which choose between Has/HasNot and Is/IsNot terms and decide
' whether values are quoted.
Imports System.ComponentModel
Imports System.Windows.Input
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.Syrenia.Expressions
Imports IDataGridCommon

Namespace ViewModel.AutoFilters
    Public MustInherit Class SelectionFilterBase
        Inherits FilterViewBase
        ''' <summary>
        ''' Source of the initial entries. It stays Nothing with the second constructor, so
        ''' MatchEntries then starts empty and is filled only through AddChoice.
        ''' </summary>
        Protected _DefinitionChoices As DefinitionChoicesBase
        Public Sub New(def As DefinitionChoicesBase, provider As IDataGridPropertyProvider, path As PathInfo)
            MyBase.New(provider, path)
            _DefinitionChoices = def
        End Sub

        Public Sub New(provider As IDataGridPropertyProvider, path As PathInfo)
            MyBase.New(provider, path)
        End Sub

        Public Sub AddChoice(c As DefinitionChoiceBase)
            ' Reading MatchEntries here first fills it from _DefinitionChoices, so a choice the
            ' definition already supplied is not added twice. Duplicates are detected by
            ' ChoiceValue, not by reference.
            If Not MatchEntries.Any(Function(cc) cc.Choice.ChoiceValue = c.ChoiceValue) Then
                MatchEntries.Add(New ChoiceSelection(c, Me))
            End If
        End Sub

        Protected Overrides Sub _Clear()
            For Each entry In MatchEntries
                entry.Selection = SelectionChoices.Ignore
            Next
        End Sub

        ''' <summary>
        ''' Runs SetExpression each time it executes. Changing a Selection does not rebuild
        ''' Expression anywhere in this class, so the view applies choices through this command.
        ''' </summary>
        Private _ApplyChoicesCommand As ICommand = New RelayCommand(Sub()
                                                                        SetExpression()
                                                                    End Sub)

        Public ReadOnly Property ApplyChoicesCommand As ICommand
            Get
                Return _ApplyChoicesCommand
            End Get
        End Property

        Private _MatchEntries As ObservableCollectionEx(Of ChoiceSelection)
        Public ReadOnly Property MatchEntries As ObservableCollectionEx(Of ChoiceSelection)
            Get
                ' Built once, on first read; later changes to _DefinitionChoices are not picked
                ' up. Entries are added through the delayed wrapper, and its Using block ends
                ' before the collection is returned.
                If _MatchEntries Is Nothing Then
                    _MatchEntries = New ObservableCollectionEx(Of ChoiceSelection)
                    If _DefinitionChoices IsNot Nothing AndAlso _DefinitionChoices.Entries.Any Then
                        Using delayed = _MatchEntries.DelayNotifications

                            For Each c In _DefinitionChoices.Entries
                                delayed.Add(New ChoiceSelection(c, Me))
                            Next
                        End Using
                    End If
                End If
                Return _MatchEntries
            End Get
        End Property

        ''' <summary>
        ''' One row of the choice list. It pairs a definition choice with the user's three-state
        ''' Selection, which starts as Ignore.
        ''' </summary>
        Public Class ChoiceSelection
            Inherits ObservableObject
            Implements IFindable

            Public Sub New(choice As DefinitionChoiceBase, source As SelectionFilterBase)
                _Choice = choice
                _Filter = source
            End Sub

            Private _Choice As DefinitionChoiceBase
            Public ReadOnly Property Choice As DefinitionChoiceBase
                Get
                    Return _Choice
                End Get
            End Property

            Private _Filter As SelectionFilterBase

            Private _Selection As SelectionChoices = SelectionChoices.Ignore
            Public Property Selection As SelectionChoices
                Get
                    Return _Selection
                End Get
                Set(value As SelectionChoices)
                    ' MvvmLight's Set assigns the field and raises PropertyChanged for Selection
                    ' only when the value actually differs.
                    [Set](Function() Selection, _Selection, value)
                End Set
            End Property

            Private _ToggleCommand As ICommand = New RelayCommand(AddressOf ToggleState)

            Public ReadOnly Property ToggleCommand As ICommand
                Get
                    Return _ToggleCommand
                End Get
            End Property

            ''' <summary>
            ''' Holding either Ctrl key always sets MustNotContain. Without Ctrl, a click toggles:
            ''' Ignore becomes MustContain, and MustContain or MustNotContain becomes Ignore.
            ''' </summary>
            Private Sub ToggleState()
                If Keyboard.IsKeyDown(Key.LeftCtrl) Or Keyboard.IsKeyDown(Key.RightCtrl) Then
                    Selection = SelectionChoices.MustNotContain
                    Return
                End If

                If Selection = SelectionChoices.Ignore Then
                    Selection = SelectionChoices.MustContain
                Else
                    Selection = SelectionChoices.Ignore
                End If
            End Sub


            Public Function Matches(pattern As SearchPattern) As Double Implements IFindable.Matches
                ' Uses the VB Like operator with wildcards on both sides, so any substring match
                ' scores 1. An empty search text matches every choice, and characters such as ?, #
                ' or [ in the search text act as Like pattern characters.
                If Choice.ChoiceText Like "*" & pattern.UserProvidedSearchText & "*" Then
                    Return 1
                Else
                    Return 0
                End If
            End Function

        End Class

        ''' <summary>
        ''' Set by subclasses. When true, the filter builds Has/HasNot terms, which All can join
        ''' with AND; when false, it builds Is terms joined with OR.
        ''' </summary>
        Protected _MultiSelection As Boolean
        Public ReadOnly Property MultiSelection As Boolean
            Get
                Return _MultiSelection
            End Get
        End Property

        Private _All As Boolean = False
        Public Property All As Boolean
            Get
                Return _All
            End Get
            Set(value As Boolean)
                [Set](Function() All, _All, value)
            End Set
        End Property

        ''' <summary>
        ''' When a subclass sets this, GetValue wraps each choice value in double quotes, so abc
        ''' becomes "abc".
        ''' </summary>
        Protected _AsString As Boolean = False

        Private Function GetValue(entry As ChoiceSelection) As String
            If _AsString Then
                Return String.Format("""{0}""", entry.Choice.ChoiceValue)
            Else
                Return entry.Choice.ChoiceValue
            End If

        End Function
        ''' <summary>
        ''' Example: A is MustContain and B is MustNotContain. Multi-selection gives "Has(A) OR
        ''' HasNot(B)", or AND when All is set. Single selection ORs the Is terms and ANDs each
        ''' IsNot term onto them: "((Is(A))) AND (IsNot(B))". With no selected entries, Expression
        ''' becomes an empty string.
        ''' </summary>
        Friend Overrides Sub SetExpression()
            ' cList collects the terms that are joined with each other. In single selection,
            ' excluded keeps the IsNot terms apart so that each one is ANDed onto the whole OR
            ' group instead of being ORed into it.
            Dim cList As New List(Of String)
            Dim excluded As New List(Of String)
            For Each entry In MatchEntries
                If entry.Selection = SelectionChoices.MustContain Then
                    If MultiSelection Then
                        cList.Add(String.Format("Has({0})", GetValue(entry)))
                    Else
                        cList.Add(String.Format("(Is({0}))", GetValue(entry)))
                    End If

                ElseIf entry.Selection = SelectionChoices.MustNotContain Then
                    If MultiSelection Then
                        cList.Add(String.Format("HasNot({0})", GetValue(entry)))
                    Else
                        excluded.Add(String.Format("(IsNot({0}))", GetValue(entry)))
                    End If
                End If
            Next

            Dim joined As String
            If MultiSelection AndAlso All Then
                joined = String.Join(" AND ", cList)
            Else
                joined = String.Join(" OR ", cList)
            End If
            For Each term In excluded
                ' An empty joined string means there is no MustContain term, so the first IsNot
                ' term stands alone. Excluding only B gives (IsNot(B)); also excluding C gives
                ' ((IsNot(B))) AND (IsNot(C)).
                joined = If(joined = "", term, $"({joined}) AND {term}")
            Next
            Expression = joined

        End Sub

    End Class

End Namespace
