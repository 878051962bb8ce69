' Tracks depth and the current definition while a definition tree is walked. Callers pair each
' EnterRecursion with a LeaveRecursion, and derived classes react through the two hooks.
' PrintRecursinator accumulates lines indented by depth.
Imports pelnevio.todoService.Definition

Public MustInherit Class RecursinatorBase

    Public Property RecursionDepth As Int32

    Public Sub EnterRecursion(def As DefinitionBase)
        CurrentDefinition = def

        RecursionDepth += 1
        OnEnterRecursion()
    End Sub

    ''' <summary>
    ''' Only decrements the depth. CurrentDefinition still holds the last entered definition, and
    ''' def is not used.
    ''' </summary>
    Public Sub LeaveRecursion(def As DefinitionBase)
        RecursionDepth -= 1

        OnLeaveRecursion()
    End Sub

    Protected Overridable Sub OnEnterRecursion()

    End Sub

    Protected Overridable Sub OnLeaveRecursion()

    End Sub


    Public Property CurrentDefinition As DefinitionBase

End Class

Public MustInherit Class ClosedRecursinatorBase
    Inherits RecursinatorBase

    Public MustOverride Sub _ItemOperation(Definition As DefinitionBase, rec As RecursinatorBase)

End Class

Public Class PrintRecursinator
    Inherits RecursinatorBase

    Private _ResultString As String

    Sub AddLine(line As String)
        ' Prefixes one tab per depth level, so depth 2 yields two tabs. A negative depth, left by
        ' an unmatched LeaveRecursion, makes New String throw.
        _ResultString &= New String(ControlChars.Tab, RecursionDepth) & line & Environment.NewLine
    End Sub

    Public Overrides Function ToString() As String
        Return _ResultString
    End Function

    Public Sub New(sStartString As String)
        Call AddLine(sStartString)
    End Sub
End Class
