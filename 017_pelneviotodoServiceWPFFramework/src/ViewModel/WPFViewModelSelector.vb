' Provides bulk selection over a collection of view models for WPF: selecting, deselecting or
' inverting every item, each also exposed as a RelayCommand created with the instance. Selected
' items can receive a value through a caller-supplied SetValueAction, or have a script run on them
' through the client environment's script engine. A separate pair of functions renders two PDF
' documents from a service object into mail attachments. MailThis bundles a mail template with a
' token.
Imports System.Windows.Input
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.todoService.Common.AzureServices.MailClient
Imports pelnevio.todoService.Common.ViewModel

Namespace ViewModel
Public Class WPFViewModelSelector(Of T As {ViewModelBase, pelnevio.Common.Utilities.IValueSetter})
  Inherits ViewModelSelectorBase
  Private Shared Shadows ReadOnly log As New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger())

  Private _Source As ICollection(Of T)

  ''' <summary>
  ''' Without a source, the selection methods and the script command do nothing.
  ''' </summary>
  Sub New()
    _Source = Nothing
  End Sub

  Sub New(source As ICollection(Of T))
    log.Debug("Making new ViewModelSelector", Nothing)
    _Source = source
  End Sub

  Public Sub SelectAll()
    If _Source IsNot Nothing Then
      For Each itm In _Source
        itm.IsSelected = True
      Next
    End If
  End Sub

  Public Sub DeselectAll()
    If _Source IsNot Nothing Then
      For Each itm In _Source
        itm.IsSelected = False
      Next
    End If
  End Sub

  Public Sub ReverseSelection()
    If _Source IsNot Nothing Then
      For Each itm In _Source
        ' Inverts each item's own flag, so a mixed selection becomes its complement.
        itm.IsSelected = Not itm.IsSelected
      Next
    End If
  End Sub

  Private _SelectAllCommand As ICommand = New RelayCommand(AddressOf SelectAll)

  Public ReadOnly Property SelectAllCommand As ICommand
    Get
      Return _SelectAllCommand
    End Get
  End Property

  Private _DeselectAllCommand As ICommand = New RelayCommand(AddressOf DeselectAll)

  Public ReadOnly Property DeselectAllCommand As ICommand
    Get
      Return _DeselectAllCommand
    End Get
  End Property

  Private _ReverseSelectionCommand As ICommand = New RelayCommand(AddressOf ReverseSelection)

  Public ReadOnly Property ReverseSelectionCommand As ICommand
    Get
      Return _ReverseSelectionCommand
    End Get
  End Property

  Private _SetValueAction As Action(Of T, String, Object)
  Public Property SetValueAction As Action(Of T, String, Object)
    Get
      Return _SetValueAction
    End Get
    Set
      _SetValueAction = Value
    End Set
  End Property

  ''' <summary>
  ''' Goes over the selected items in the source. An exception from one item is swallowed, so the
  ''' remaining items are still processed.
  ''' </summary>
  Public Sub SetForAllSelected(path As String, value As Object)
    ' Without an action, nothing is changed.
    If SetValueAction Is Nothing Then Return
    For Each itm In _Source.Where(Function(i) i.IsSelected)
      Try
        SetValueAction.Invoke(itm, path, value)
      Catch ex As Exception
      End Try
    Next
  End Sub

  Private _ForAllCommand As ICommand = New RelayCommand(Of String)(AddressOf RunScriptForAll)

  Public ReadOnly Property ForAllCommand As ICommand
    Get
      Return _ForAllCommand
    End Get
  End Property

  ''' <summary>
  ''' Each run is awaited before the next one starts, so scripts run one at a time in source order.
  ''' The command parameter string is passed unchanged to every run, and the results are discarded.
  ''' </summary>
  Private Async Sub RunScriptForAll(obj As String)
    If _Source Is Nothing Then Return
    For Each selected In _Source
      If selected.IsSelected Then
        Dim x = Await WPFServiceLocator.ClientEnvironment.Script.Resource.Engine.RunAsync(selected, obj)
      End If
    Next
  End Sub

  Private Function MakeAttachmentsAsync(arg As pelnevio.todoService.Common.ITextScriptable) As Task(Of IEnumerable(Of MailTemplate.MailAttachment))
    ' Runs MakeAttachments on a pool thread and blocks that thread on its result, which keeps the
    ' caller's thread free.
    Return Task.Run(Function() MakeAttachments(arg).Result)
  End Function


  Private Sub OnConfirmationSent(obj As String)

  End Sub

  Private Async Function MakeAttachments(arg As pelnevio.todoService.Common.ITextScriptable) As Task(Of IEnumerable(Of MailTemplate.MailAttachment))
    ' The cast sits outside the Try, so an argument that is not a ViewServiceObject throws instead
    ' of returning Nothing.
    Dim sVO = DirectCast(arg, ViewServiceObject)
    Try

      Dim rechnung = New MailTemplate.MailAttachment With
        {.ContentType = "application/pdf", .FileName = sVO.RenderTextScript("Rechnung Nr {{rechnungsnummer}}.pdf", Nothing)}
      rechnung.FilePath = Await sVO.RenderDocument("Rechnung", True)

      ' The second document comes from the first value of the auftragID property and is rendered
      ' with its own template.
      Dim mt = sVO.PropertyValue("auftragID").Value.First
      Dim auftrag = New MailTemplate.MailAttachment With
        {.ContentType = "application/pdf", .FileName = sVO.RenderTextScript("Auftrag.pdf", Nothing)}
      auftrag.FilePath = Await mt.RenderDocument("AusstellervertragTORROMEX", True)

      Return {rechnung, auftrag}
    Catch ex As Exception

    End Try
    ' Any failure while rendering yields Nothing rather than an exception, so callers must handle
    ' Nothing.
    Return Nothing
  End Function

End Class

Public Class MailThis
  Public Mail As pelnevio.todoService.Common.AzureServices.MailClient.MailTemplate
  Public Token As String
End Class
End Namespace
