' Defines shared enumerations for animation kinds, command outcomes, command responses and
' combinable keyboard modifiers.
Imports pelnevio.todoService.Common.Enumerations
Public Enum AnimationTypes
  Undefined
  PaneOpen
  PaneClose
  PaneMinimize
  PaneExpand
  PaneResize
  ToolOpen
  ToolClose
  ToolMinimize
  ToolResize
End Enum

Public Enum CommandResults
  Success
  Canceled
  Regretted
  Failed
  Running
End Enum
Public Enum CommandResponses
  CommandExecuted
  CommandIssued
  CommandDenied
End Enum

<Flags> Public Enum KeyboardModifiers
  ''' <summary>
  ''' None is zero and the other modifiers are powers of two, so Shift and Ctrl together give 3.
  ''' </summary>
  None
  ShiftKey = 1
  CtrlKey = 2
  AltKey = 4
End Enum
