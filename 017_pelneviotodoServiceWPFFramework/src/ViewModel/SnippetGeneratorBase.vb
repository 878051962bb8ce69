' Base for generators whose GetText output can be dragged elsewhere as plain text. FieldIdentifier
' and FieldLabel fill each other in: setting one while the other is empty copies it across. After
' that, each changes independently. The constructor wires a TextDragHandler to GetText, so the
' text is produced when a drag starts, not when the handler is created.
Imports pelnevio.Common.Utilities
Imports GalaSoft.MvvmLight
Imports GongSolutions.Wpf.DragDrop
Imports System.Windows
Imports pelnevio.Common.Logging
Imports NLog

Namespace ViewModel
Public MustInherit Class SnippetGeneratorBase
    Inherits ObservableObject

    Private _FieldIdentifier As String = ""
    Public Property FieldIdentifier() As String
        Get
            Return _FieldIdentifier
        End Get
        Set(value As String)
            ' [Set] returns True only when the value actually changes, so the copy happens only on
            ' a real change. For example, setting "dueDate" while the label is empty makes the
            ' label "dueDate" too.
            If [Set](Function() FieldIdentifier, _FieldIdentifier, value) Then
                ' _FieldLabel starts as Nothing, and the VB = "" comparison treats Nothing as
                ' empty.
                If _FieldLabel = "" Then
                    [Set](Function() FieldLabel, _FieldLabel, value)
                End If
            End If
        End Set
    End Property

    Private _FieldLabel As String
    Public Property FieldLabel() As String
        Get
            Return _FieldLabel
        End Get
        Set(value As String)
            If [Set](Function() FieldLabel, _FieldLabel, value) Then
                If _FieldIdentifier = "" Then
                    ' The identifier gets a lowercased copy, so the label "Due Date" yields the
                    ' identifier "due date".
                    [Set](Function() FieldIdentifier, _FieldIdentifier, value.ToLower)
                End If
            End If
        End Set
    End Property

    Public MustOverride Function GetText() As String

    Private _DragHandler As TextDragHandler

    Protected Sub New()
        ' AddressOf GetText binds to the derived class's override, which is called only at drag
        ' time.
        _DragHandler = New TextDragHandler(AddressOf GetText)
    End Sub

    Public ReadOnly Property DragHandler() As TextDragHandler
        Get
            Return _DragHandler
        End Get
    End Property

End Class

''' <summary>
''' Drag source that hands over text from a supplied function as a copy operation.
''' </summary>
Public Class TextDragHandler
    Implements IDragSource

    Private _GetText As Func(Of String)
    Private Shared ReadOnly log As LogService = New LogService(LogManager.GetCurrentClassLogger())

    Public Sub New(getText As Func(Of String))
        _GetText = getText
    End Sub

    Public Sub StartDrag(dragInfo As IDragInfo) Implements IDragSource.StartDrag
        Dim text As String = _GetText.Invoke()
        ' Empty or Nothing text leaves dragInfo without data, so nothing useful is offered to a
        ' drop target.
        If text <> "" Then
            dragInfo.DataFormat = DataFormats.GetDataFormat(DataFormats.Text)
            dragInfo.Data = text
            dragInfo.Effects = DragDropEffects.Copy
        End If
    End Sub

    Public Sub Dropped(dropInfo As IDropInfo) Implements IDragSource.Dropped
    End Sub

    Public Sub DragDropOperationFinished(operationResult As DragDropEffects, dragInfo As IDragInfo) Implements IDragSource.DragDropOperationFinished
    End Sub

    Public Sub DragCancelled() Implements IDragSource.DragCancelled
    End Sub

    ''' <summary>
    ''' Dragging may always start; empty text is handled in StartDrag instead.
    ''' </summary>
    Public Function CanStartDrag(dragInfo As IDragInfo) As Boolean Implements IDragSource.CanStartDrag
        Return True
    End Function

    Public Function TryCatchOccurredException(exception As Exception) As Boolean Implements IDragSource.TryCatchOccurredException
        log.Warn(exception, "Exception when Dragging", Nothing)
        ' Returning True marks the exception as handled after it has been logged.
        Return True
    End Function

End Class
End Namespace
