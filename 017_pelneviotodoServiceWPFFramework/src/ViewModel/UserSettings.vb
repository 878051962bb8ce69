Imports pelnevio.Common.WPFControls
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.ViewModel
Imports GalaSoft.MvvmLight.CommandWpf
Imports System.Security
Imports System.Windows.Input

Namespace ViewModel

    Public Class ViewUserSettings
        Inherits ViewInternalObjectBase

        Sub New(ByVal modelObject As InternalObjectBase, ByVal displayContext As WorkspaceContext, ByVal desc As ViewModelDescriptorBase)
            MyBase.New(modelObject, displayContext, desc)
        End Sub

    End Class

    Public Class ViewFrameworkUser
        Inherits ViewInternalObjectBase

        Public Sub New(ByVal modelObject As FrameworkUser, ByVal displayContext As WorkspaceContext, ByVal desc As ViewModelDescriptorBase)
            MyBase.New(modelObject, displayContext, desc)
        End Sub

        Private _NewPasswordCommand As RelayCommand = New RelayCommand(AddressOf NewPasswordExecute)
        Public ReadOnly Property NewPasswordCommand As RelayCommand
            Get
                Return _NewPasswordCommand
            End Get
        End Property

        ''' <summary>
        ''' Sets the generated password on the model before the save, so the save stores it. It then
        ''' copies the credentials to the clipboard and waits for the user to close a message box
        ''' that shows the same text. Being an Async Sub, any exception is not passed back to
        ''' whoever ran the command.
        ''' </summary>
        Private Async Sub NewPasswordExecute()
            Dim tu = CType(Target, FrameworkUser)

            ' The GUID "N" format is 32 hex digits with no hyphens, and Left keeps the first 8,
            ' giving a password such as "3f2a9c01".
            Dim hintString = Left(Guid.NewGuid.ToString("N"), 8)
            Dim pass As New SecureString
            For Each c In hintString
                pass.AppendChar(c)
            Next
            tu.OverridePassword(pass, pelnevio.todoService.Common.TodoServiceLocator.PasswordMatcher)

            ' Two tab-separated lines, e-mail then password; the clipboard and the message box
            ' both get this exact text.
            Dim msg = $"E-Mail:{vbTab}{tu.UserEmail}{Environment.NewLine}Passwort:{vbTab}{hintString}"
            System.Windows.Forms.Clipboard.SetText(msg)
            SaveCommand.Execute(Nothing)
            WPFServiceLocator.NotifyUser("Benutzer gespeichert und Daten ins Clipboard kopiert.", "_ToastNotification")

            Await WaitForInteraction(MessageboxInteractor.OkOnly("Neues Passwort erzeugt", "", msg))

            tu = Nothing
        End Sub

    End Class

    ''' <summary>
    ''' One list entry per class description: the Target is a TypeWrapper around the described type,
    ''' and the stored maker builds new instances of that type.
    ''' </summary>
    Public Class ViewInternalObjectItem
        Inherits ConfirmableViewModelBase(Of TypeWrapper)

        Private _Maker As ViewInternalObjectBase
        Private _Desc As ClassDescription

        Sub New(ByVal desc As ClassDescription, ByVal maker As ViewInternalObjectBase)
            MyBase.New(New TypeWrapper(desc.SourceType),
                WPFServiceLocator.ViewWorkspace.WorkspaceContext, Nothing)

            _Desc = desc
            _Maker = maker
        End Sub

        Public ReadOnly Property Desc As ClassDescription
            Get
                Return _Desc
            End Get
        End Property

        Private _MakeNewCommand As RelayCommand = New RelayCommand(AddressOf MakeNewExecute)
        Public ReadOnly Property MakeNewCommand As RelayCommand
            Get
                Return _MakeNewCommand
            End Get
        End Property

        ''' <summary>
        ''' Asks the maker for a new object of the wrapped type and builds its view model through
        ''' the factory. It then sends a SelectOrOpen document command so the workspace shows that
        ''' view model.
        ''' </summary>
        Private Async Sub MakeNewExecute()
            Dim newObject = Await _Maker._MakeNewItem(Target.T)
            Dim vm = Await pelnevio.todoService.Common.TodoServiceLocator.ViewModelFactory.CreateNewAsync(newObject)

            ViewDeveloperWorkspace.DevDocumentCommand.Send(vm, ViewDeveloperWorkspace.DevDocumentCommand.CommandTypes.SelectOrOpen)
        End Sub

    End Class

    ''' <summary>
    ''' Lets a plain Type act as a model that has a unique key.
    ''' </summary>
    Public Class TypeWrapper
        Implements Interfaces.IUniqueModel

        Sub New(ByVal sourceType As Type)
            T = sourceType
        End Sub

        Public Property T As Type

        Public ReadOnly Property UniqueModelKey As String Implements Interfaces.IUniqueModel.UniqueModelKey
            Get
                ' The key is the type's full name, so two wrappers around the same type get equal
                ' keys.
                Return T.FullName
            End Get
        End Property


    End Class


    ''' <summary>
    ''' Offers commands that download a remote-maintenance executable into the tool folder and
    ''' launch it from there.
    ''' </summary>
    Public Class ViewRemoteDesktop
        Inherits ConfirmableViewModelBase

        Private Const EXEFILENAME = "todo_helpdesk_v2.exe"
        Private Const DOWNLOADURL = "https://get.anydesk.com/YOUR_ANYDESK_CLIENT_ID/" & EXEFILENAME
        Public Sub New()
            MyBase.New(Nothing)
        End Sub

        Public ReadOnly Property PathToExe As String
            Get
                Return IO.Path.Combine(WPFServiceLocator.ToolFolder, EXEFILENAME)
            End Get
        End Property

        Private _Downloader As WebFileDownloader
        ''' <summary>
        ''' Built on first access and reused after that, always with the same URL, target folder and
        ''' file name.
        ''' </summary>
        Public ReadOnly Property Downloader As WebFileDownloader
            Get
                If _Downloader Is Nothing Then
                    _Downloader = New WebFileDownloader(DOWNLOADURL, WPFServiceLocator.ToolFolder, EXEFILENAME)
                End If
                Return _Downloader
            End Get
        End Property

        Private _StartCommand As ICommand = New RelayCommand(AddressOf StartExecute)
        Public ReadOnly Property StartCommand As ICommand
            Get
                Return _StartCommand
            End Get
        End Property

        ''' <summary>
        ''' RelayCommand takes a parameterless action, so the lambda awaits the function and drops
        ''' its Boolean result.
        ''' </summary>
        Private _RedownloadCommand As ICommand = New RelayCommand(Async Sub() Await RedownloadExecute())
        Public ReadOnly Property RedownloadCommand As ICommand
            Get
                Return _RedownloadCommand
            End Get
        End Property

        Public ReadOnly Property IsStoredLocally As Boolean
            Get
                Return IO.File.Exists(PathToExe)
            End Get
        End Property

        ''' <summary>
        ''' Returns True only when a fresh download succeeded. An existing copy is deleted first, so
        ''' a failed delete stops the download before it starts.
        ''' </summary>
        Private Async Function RedownloadExecute() As Task(Of Boolean)
            If IsStoredLocally Then
                Try
                    IO.File.Delete(PathToExe)
                Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
                    WPFServiceLocator.NotifyUser("Die Fernwartungssoftware konnte nicht ersetzt werden, da sie noch verwendet wird.", "_ToastNotification")
                    Return False
                End Try
            End If

            WPFServiceLocator.NotifyUser("Die Fernwartungssoftware wird heruntergeladen...", "_ToastNotification")
            Dim result = Await Downloader.DownloadAsync
            If result = False Then
                WPFServiceLocator.NotifyUser("Die Fernwartungssoftware konnte nicht heruntergeladen werden.", "_ToastNotification")
                Return False
            End If
            ' IsStoredLocally is read from the file system and raises no change itself, so
            ' bindings are told to re-read it after the download.
            RaisePropertyChanged(Function() IsStoredLocally)
            Return True

        End Function
        Private Async Sub StartExecute()
            ' The If operator evaluates only the chosen branch, so a download runs only when the
            ' file is missing; an existing copy is started as it is.
            Dim result = If(IsStoredLocally, True, Await RedownloadExecute)

            If result Then
                If FileHelper.TryOpen(PathToExe) Then
                    WPFServiceLocator.NotifyUser("Die Fernwartungssoftware wurde in einem eigenen Fenster gestartet.", "_ToastNotification")
                Else
                    WPFServiceLocator.NotifyUser("Die Fernwartungssoftware konnte nicht gestartet werden.", "_ToastNotification")
                End If
            End If
        End Sub

    End Class

End Namespace
