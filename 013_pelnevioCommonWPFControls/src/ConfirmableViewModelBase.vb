' Three view-model base classes that answer confirmation requests with a modal Yes/No message box.
' The non-generic, observable generic and plain generic variants each override _GetConfirmation
' and delegate to one shared routine. All three therefore show the same German-titled dialog and
' report the user's choice through the callback.
Imports System.ComponentModel
Imports pelnevio.todoService.ViewModel
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.Common.Utilities.Interfaces

Public Class ConfirmableViewModelBase
    Inherits ViewModelBase


    Shared Sub _GetConfirmationShared(subject As Object, callback As IConfirmer.ConfirmationCallback)
        ' The subject's ToString text is the prompt, so subject must not be Nothing. Yes maps to
        ' Confirmed and any other answer to Denied. The callback runs synchronously, before this
        ' method returns.
        If MsgBox(subject.ToString, MsgBoxStyle.YesNo, "Bitte bestätigen") = MsgBoxResult.Yes Then
            callback(IConfirmer.Confirmations.Confirmed)
        Else
            callback(IConfirmer.Confirmations.Denied)
        End If
    End Sub

    Public Sub New(desc As ViewModelDescriptorBase)
        MyBase.New(desc)
    End Sub

    Public Overrides Sub _GetConfirmation(subject As Object, callback As IConfirmer.ConfirmationCallback)
        _GetConfirmationShared(subject, callback)
    End Sub

End Class

Public Class ConfirmableObservableViewModelBase(Of T As {INotifyPropertyChanged, IUniqueModel})
    Inherits ObservableViewModelBase(Of T)


    Public Sub New(modelObject As T, displayContext As pelnevio.todoService.WorkspaceContext, desc As ViewModelDescriptorBase)
        MyBase.New(modelObject, displayContext, desc)
    End Sub

    Public Overrides Sub _GetConfirmation(subject As Object, callback As IConfirmer.ConfirmationCallback)
        ConfirmableViewModelBase._GetConfirmationShared(subject, callback)
    End Sub

End Class

Public Class ConfirmableViewModelBase(Of T As {IUniqueModel})
    Inherits ViewModelBase(Of T)


    Public Sub New(modelObject As T, displayContext As pelnevio.todoService.WorkspaceContext, desc As ViewModelDescriptorBase)
        MyBase.New(modelObject, displayContext, desc)
    End Sub

    Public Overrides Sub _GetConfirmation(subject As Object, callback As IConfirmer.ConfirmationCallback)
        ConfirmableViewModelBase._GetConfirmationShared(subject, callback)
    End Sub

End Class
