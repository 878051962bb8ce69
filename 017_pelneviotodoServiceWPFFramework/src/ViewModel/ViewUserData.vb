' View model for the signed-in user's account data, built on a confirmable view model base over
' the UserData singleton. Both constructors subscribe to CurrentUserPasswordChanged messages, so
' password change results reach this instance through the messenger instead of direct calls. The
' nested Descriptor returns the same singleton, so descriptor-based loading and the parameterless
' constructor share one model object. When a change fails, the handler shows a message box and
' then reopens the dialog through CallDialog. When a change succeeds, it saves the session user
' and closes the password changer.
Imports System.Xml.Serialization
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.Json
Imports pelnevio.Common.ViewModel
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.DBAccess
Imports pelnevio.todoService.ViewModel

Namespace ViewModel

Public Class ViewUserData
    Inherits ConfirmableViewModelBase(Of UserData)

#Region "Constructors"

    Public Sub New(modelObject As UserData, displayContext As WorkspaceContext, desc As ViewModelDescriptorBase)
        MyBase.New(modelObject, displayContext, desc)
        ' Both constructors register the same handler; an instance created without this line would
        ' never react to password change results.
        WPFServiceLocator.Messenger.Register(Of CurrentUserPasswordChanged)(Me, AddressOf OnPasswordChanged, False)
    End Sub

    Public Sub New()
        ' Uses the UserData singleton and the current workspace context, so the model matches what
        ' Descriptor._GetModelAsync supplies.
        MyBase.New(UserData.Singleton, WPFServiceLocator.ViewWorkspace.WorkspaceContext, New Descriptor)
        WPFServiceLocator.Messenger.Register(Of CurrentUserPasswordChanged)(Me, AddressOf OnPasswordChanged, False)
    End Sub

    ''' <summary>
    ''' Method to get a display name for this viewmodel without loading the complete Model
    ''' </summary>
    Protected Overrides Function _GetDisplayName() As Task(Of String)
        ' Fixed text, so no model access is needed to show the title.
        Return Task.FromResult("Ihre todo.service Benutzerdaten")
    End Function

    ''' <summary>
    ''' Method to get a display icon for this viewmodel without loading the complete Model
    ''' </summary>
    Protected Overrides Function _GetDisplayIcon() As String
        Return "account-circle"
    End Function

#End Region ' Constructors

#Region "Properties"

    Public ReadOnly Property User As FrameworkUser
        Get
            ' Read from the session context on every access rather than from the model, so the
            ' password-change save writes the current session user.
            Return TodoServiceLocator.SessionContext.User
        End Get
    End Property

    Private _IsPasswordChangerOpen As Boolean = False
    Public Property IsPasswordChangerOpen As Boolean
        Get
            Return _IsPasswordChangerOpen
        End Get
        Set(value As Boolean)
            ' Assigns through the base Set helper so bindings are notified; the success branch of
            ' OnPasswordChanged sets this back to False.
            [Set](Function() IsPasswordChangerOpen, _IsPasswordChangerOpen, value)
        End Set
    End Property

#End Region ' Properties

#Region "Public Classes"

    <XmlType("UserData")>
    Public Class Descriptor
        Inherits ViewModelDescriptorBase(Of ViewUserData, UserData)

        ''' <summary>
        ''' Ignores the context and always yields the singleton, wrapped in a completed task.
        ''' </summary>
        Protected Overrides Function _GetModelAsync(context As WorkspaceContext) As Task(Of UserData)
            Return Task.FromResult(UserData.Singleton)
        End Function
    End Class

#End Region ' Public Classes

#Region "EventHandlers"

    ''' <summary>
    ''' Each rejection case waits until its message box is dismissed, then calls CallDialog(Me,
    ''' Nothing) to reopen the dialog so the user can try again. Result values without a Case are
    ''' ignored.
    ''' </summary>
    Private Async Sub OnPasswordChanged(obj As CurrentUserPasswordChanged)
        Select Case obj.Info.Result
            Case PasswordChangedEventArgs.PasswordChangedResults.OldPasswordWrong
                Await WPFServiceLocator.MainViewModel.WaitForInteraction(MessageboxInteractor.OkOnly("Kennwort nicht geändert", "lock-reset",
                                                                     "Das aktuelle Kennwort wurde nicht korrekt eingegeben."))
                WPFServiceLocator.CallDialog(Me, Nothing)

            Case PasswordChangedEventArgs.PasswordChangedResults.PasswordsDontMatch
                Await WPFServiceLocator.MainViewModel.WaitForInteraction(MessageboxInteractor.OkOnly("Kennwort nicht geändert", "lock-reset",
                                                                     "Die eingegebenen Kennwörter stimmen nicht überein."))
                WPFServiceLocator.CallDialog(Me, Nothing)

            Case PasswordChangedEventArgs.PasswordChangedResults.NewPasswordTooWeak
                Await WPFServiceLocator.MainViewModel.WaitForInteraction(MessageboxInteractor.OkOnly("Kennwort nicht geändert", "lock-reset",
                                                                     "Das neue Kennwort ist zu schwach."))
                WPFServiceLocator.CallDialog(Me, Nothing)

            Case PasswordChangedEventArgs.PasswordChangedResults.PasswordPwned
                ' The body text is taken from the resource entry named PasswordPwned; First throws
                ' if no such entry exists.
                Await WPFServiceLocator.MainViewModel.WaitForInteraction(MessageboxInteractor.OkOnly("Dieses Kennwort ist nicht sicher!", "lock-alert",
                                                                     CosmosDBResources.Resources.GetText().First(
                                                                         Function(x) x.Name = "PasswordPwned").Body))
                WPFServiceLocator.CallDialog(Me, Nothing)

            Case PasswordChangedEventArgs.PasswordChangedResults.PasswordChanged
                ' The save blocker stays active for the whole Using block, including the
                ' confirmation or error message shown afterwards.
                Using WPFServiceLocator.MainViewModel.AsyncInteraction(ViewBlocker.Save(), Nothing)
                    Dim doc As New InternalDBDocument(User)
                    ' Wraps the session user in a database document and saves it with status
                    ' Current.
                    Dim res = Await TodoServiceLocator.ServiceDB.SaveAsync(doc, DocumentStati.Current)

                    If res.Success Then
                        Await WPFServiceLocator.MainViewModel.WaitForInteraction(MessageboxInteractor.OkOnly("Kennwort geändert", "lock",
                                                                             "Das neue Kennwort ist ab sofort gültig."))
                    Else
                        Await WPFServiceLocator.MainViewModel.WaitForInteraction(MessageboxInteractor.OkOnly("Fehler", "lock-reset",
                                                                             "Beim Speichern der Benutzerdaten ist ein Fehler aufgetreten"))
                        ' A failed save reopens the dialog, as in the rejection cases.
                        WPFServiceLocator.CallDialog(Me, Nothing)
                    End If

                    ' Runs after both success and failure, so the password changer closes even
                    ' when saving failed.
                    IsPasswordChangerOpen = False
                End Using

        End Select
    End Sub

#End Region ' EventHandlers

End Class

End Namespace
