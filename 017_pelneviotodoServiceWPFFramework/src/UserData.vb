' Holds user state and a small download helper. UserData keeps one lazily created shared instance,
' and its UserDataAsync wraps a loader that fetches the current user object and turns it into a
' view model. WebFileDownloader streams a URL into a new file and exposes Progress, Downloading
' and LastException as observable properties. MoveResult pairs an ID with a success flag.
Imports GalaSoft.MvvmLight
Imports pelnevio.Common.Logging

Public Class UserData
    Inherits ObservableObject
    Implements pelnevio.Common.Utilities.Interfaces.IUniqueModel

    Shared _Singleton As UserData
    ''' <summary>
    ''' The instance is created on the first read, and later reads return that same instance.
    ''' </summary>
    Shared ReadOnly Property Singleton As UserData
        Get
            If _Singleton Is Nothing Then
                _Singleton = New UserData
            End If
            Return _Singleton
        End Get
    End Property

    Sub New()
        MoreStuff = "Halloi"
    End Sub

    ''' <summary>
    ''' GetUserDataView is handed to NewAsyncValueBase as the loader, and that wrapper decides when
    ''' the loader runs.
    ''' </summary>
    Dim _UserDataAsync As pelnevio.Common.Utilities.NewAsyncValueBase(Of ViewModel.ViewServiceObject) = New pelnevio.Common.Utilities.NewAsyncValueBase(Of ViewModel.ViewServiceObject)(AddressOf GetUserDataView)

    Public ReadOnly Property UserDataAsync As pelnevio.Common.Utilities.NewAsyncValueBase(Of ViewModel.ViewServiceObject)
        Get
            Return _UserDataAsync
        End Get
    End Property


    ''' <summary>
    ''' Two awaited steps: get the user service object, then build its view model through the
    ''' factory.
    ''' </summary>
    Private Async Function GetUserDataView() As Task(Of ViewModel.ViewServiceObject)
        Dim userSO = Await WPFServiceLocator.CustomerObjects.GetUser()
        Return Await Common.TodoServiceLocator.ViewModelFactory.CreateNewAsync(userSO)
    End Function

    Dim _MoreStuff As String
    Public Property MoreStuff As String
        Get
            Return _MoreStuff
        End Get
        Set(value As String)
            _MoreStuff = value
        End Set
    End Property

    ''' <summary>
    ''' The key is constant, so every UserData instance reports the same identity.
    ''' </summary>
    Public ReadOnly Property UniqueModelKey As String Implements pelnevio.Common.Utilities.Interfaces.IUniqueModel.UniqueModelKey
        Get
            Return "#USERDATAKEY#"
        End Get
    End Property
End Class

Public Class WebFileDownloader
    Inherits ObservableObject
    Implements System.IProgress(Of Single)

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

    Dim _Uri As Uri
    Dim _TargetFolder As String
    Dim _TargetFilename As String = ""

    ''' <summary>
    ''' The file name comes from the last segment of the URL path. For example, a LocalPath of
    ''' /files/a.zip gives a.zip.
    ''' </summary>
    Sub New(url As String, targetFolder As String)
        _Uri = New Uri(url)
        _TargetFolder = targetFolder

        _TargetFilename = IO.Path.GetFileName(_Uri.LocalPath)
    End Sub

    ''' <summary>
    ''' Runs the two-argument constructor first, then replaces the derived file name with the given
    ''' one.
    ''' </summary>
    Sub New(url As String, targetFolder As String, targetFilename As String)
        Me.New(url, targetFolder)
        _TargetFilename = targetFilename
    End Sub

    Dim _Progress As Single = 0
    Public ReadOnly Property Progress As Single
        Get
            Return _Progress
        End Get
    End Property

    ''' <summary>
    ''' The downloader passes itself as the progress sink, so each report updates Progress. [Set]
    ''' raises a change notification only when the value differs.
    ''' </summary>
    Public Sub Report(value As Single) Implements IProgress(Of Single).Report
        [Set](Function() Progress, _Progress, value)
    End Sub

    Private _LastException As System.Exception
    Public ReadOnly Property LastException As System.Exception
        Get
            Return _LastException
        End Get
    End Property

    Private _Downloading As Boolean = False
    Public ReadOnly Property Downloading As Boolean
        Get
            Return _Downloading
        End Get
    End Property

    Public ReadOnly Property TargetPath As String
        Get
            Return IO.Path.Combine(_TargetFolder, _TargetFilename)
        End Get
    End Property

    ''' <summary>
    ''' Returns True on success. On failure it returns False and sets LastException. Downloading is
    ''' True while the call runs.
    ''' </summary>
    Public Async Function DownloadAsync() As Task(Of Boolean)
        Dim createdFile As Boolean = False
        Try
            [Set](Function() Downloading, _Downloading, True)
            Using client = New Net.Http.HttpClient()
                ' CreateNew throws if the file already exists, so an existing file is never
                ' overwritten. createdFile is set only after the open succeeds.
                Using file = New IO.FileStream(Me.TargetPath, IO.FileMode.CreateNew)
                    createdFile = True
                    Await ThirdParty.CSharp.HttpClientExtensions.DownloadAsync(client, _Uri.OriginalString, file, Me, Nothing)
                End Using
            End Using

            Return True
        Catch ex As Exception
            log.Error(ex, "Downloading " & _Uri.OriginalString, Nothing)
            ' Deletes the partial file only when this call created it. A failed delete is logged,
            ' and the original error is still recorded.
            If createdFile Then
                Try
                    IO.File.Delete(Me.TargetPath)
                Catch deleteEx As Exception
                    log.Error(deleteEx, "Deleting partial file " & Me.TargetPath, Nothing)
                End Try
            End If
            [Set](Function() LastException, _LastException, ex)
            Return False
        Finally
            ' Resets Downloading on both the success and the failure path.
            [Set](Function() Downloading, _Downloading, False)
        End Try
    End Function
End Class

Public Class MoveResult
    Property ID As String
    Property Success As Boolean
End Class
