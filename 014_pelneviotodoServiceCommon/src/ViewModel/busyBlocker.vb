Imports pelnevio.Common.Utilities

Namespace ViewModel
''' <summary>
''' Marks the view model busy for the lifetime of this object; wrap it in a Using block so Dispose
''' clears the busy state.
''' </summary>
Public Class BusyBlocker : Implements IDisposable
    Private _ViewModel As ViewModelBase
    Private _Callback As Action(Of InteractionChoices.InteractionChoice)

    Public Sub New(viewModel As ViewModelBase, busyContent As BusyViewBase)
        _ViewModel = viewModel
        _ViewModel.SetBusy(busyContent)
    End Sub

    ''' <summary>
    ''' The callback gets the user's choice from the busy content once its interaction task
    ''' finishes.
    ''' </summary>
    Public Sub New(viewModel As ViewModelBase, busyContent As BusyViewBase, callback As Action(Of InteractionChoices.InteractionChoice))
        _ViewModel = viewModel
        _ViewModel.SetBusy(busyContent)

        _Callback = callback
        busyContent.GetInteractionResultAsync().ContinueWith(AddressOf AsyncInteractionCallback)
    End Sub

    Public ReadOnly Property BusyContent As BusyViewBase
        Get
            Return _ViewModel.BusyObject
        End Get

    End Property
    ''' <summary>
    ''' ContinueWith is given no scheduler, so this may not run on the UI thread.
    ''' </summary>
    Private Sub AsyncInteractionCallback(obj As Task(Of InteractionChoices.InteractionChoice))

        If Not _Callback Is Nothing Then
            If obj.Status = TaskStatus.RanToCompletion Then
                _Callback(obj.Result)
            Else
                _Callback(Nothing)
            End If
        End If
    End Sub
#Region "Dispose"
    Private disposedValue As Boolean ' Um Fehler bei überflüssigen Aufrufen zu erkennen

    ' Dieser Code wird hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only the first call clears the busy state; later calls do nothing.
        If Not disposedValue Then
            If disposing Then
                If Not _ViewModel Is Nothing Then
                    _ViewModel.NotBusy()
                End If
            End If

        End If
        disposedValue = True
    End Sub

    ' Dieser Code wird vom Visual Basic-Compiler hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode weiter unten in der Dispose(disposing As Boolean)-Methode hinzu.
        Dispose(True)
    End Sub
#End Region

End Class
End Namespace
