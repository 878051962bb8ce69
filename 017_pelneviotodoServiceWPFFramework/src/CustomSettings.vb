' Keeps per-project or per-user layout settings in a stored database document and groups saved
' layouts by library. Load must run first: it reads the stored document or, if that fails, creates
' and saves a fresh one, and Settings throws until then. GetLibrarySetupCollection finds or adds
' the group for a library, and the other methods work on its Setups list. UpdateUserSetup changes
' the list and starts a save that is not awaited, while DefaultLibrarySetup changes only memory.
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.DBItemMessages
Imports pelnevio.todoService.Behaviors
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.DBAccess

Public MustInherit Class CustomSettingsBase
  Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger())

  ''' <summary>
  ''' Stays Nothing until Load succeeds in either of its two branches.
  ''' </summary>
  Private _Instance As InternalDBDocument
  Private _ProjectID As String
  Private _UserID As String

  Protected Sub New(ByVal projectID As String, ByVal userID As String)
    _ProjectID = projectID
    _UserID = userID
  End Sub

  Public ReadOnly Property Settings As Behaviors.Dictionary
    Get
      If _Instance Is Nothing Then Throw New ArgumentException("No ProjectSettings Loaded")

      ' Assumes the loaded document wraps a CustomSettings; any other type fails the cast.
      Return DirectCast(_Instance.WrappedObject, CustomSettings).Settings
    End Get
  End Property

  ''' <summary>
  ''' Get-or-create: an unknown library ID adds an empty collection to Settings in memory only, so
  ''' it is stored with the next save.
  ''' </summary>
  Public Function GetLibrarySetupCollection(ByVal libraryID As String) As SetupCollection
    Dim readonlyData = Settings.FindFirstItem(Of SetupCollection)(Function(sc) sc.LibraryID = libraryID)

    If readonlyData Is Nothing Then
      readonlyData = New SetupCollection With {
          .LibraryID = libraryID
      }
      Settings.Items.Add(readonlyData)
    End If

    Return readonlyData
  End Function

  Public Function GetSetups(libraryID As String) As BehaviorCollection(Of LibrarySetup)
    Dim sc = GetLibrarySetupCollection(libraryID)

    Return sc.Setups
  End Function

  Public Function UpdateUserSetup(name As String, descriptor As ViewModel.ILibraryDescriptor, Optional setup As LibrarySetup = Nothing) As Boolean
    Dim sc = GetLibrarySetupCollection(descriptor.LibraryID)
    ' Layouts are matched by the text of the name's hash code, not by the name, so two names with
    ' equal hashes would share one key.
    Dim key = name.GetHashCode().ToString()
    Dim isNew = False

    Try
      ' First throws when no key matches, and the catch treats any exception as a new name; an
      ' existing entry is removed here and re-added at the end of the list.
      Dim exsistingSetup = sc.Setups.First(Function(s) s.Key = key)
      sc.Setups.Remove(exsistingSetup)
    Catch ex As Exception
      isNew = True
      log.Warn(ex, "Setup with this name does not exist")
    End Try

    ' Passing no setup deletes the named layout.
    If setup IsNot Nothing Then
      setup.Label = name
      setup.Key = key
      sc.Setups.Add(setup)
      If isNew Then
        WPFServiceLocator.NotifyUser($"Das Layout ""{setup.Label}"" wurde angelegt.", "_ToastNotification")
      Else
        WPFServiceLocator.NotifyUser($"Das Layout ""{setup.Label}"" wurde aktualisiert.", "_ToastNotification")
      End If
    Else
      If Not isNew Then WPFServiceLocator.NotifyUser($"Das Layout ""{name}"" wurde gelöscht.", "_ToastNotification")
    End If

    ' The save is not awaited; a failed save is logged and reported to the user, and the return
    ' value only says whether the name was new.
    SaveAndReportAsync()

    Return isNew
  End Function

  Public Async Function SaveAsync() As Task(Of Boolean)
    Dim result = Await TodoServiceLocator.ServiceDB.SaveAsync(_Instance, Json.DocumentStati.Current)

    Return result.Success
  End Function

  ''' <summary>
  ''' Async Sub so callers need not await it; all errors are caught here, and both a false result
  ''' and an exception end in the same user notice.
  ''' </summary>
  Private Async Sub SaveAndReportAsync()
    Try
      If Await SaveAsync() Then Return
      log.Warn("Saving Custom Settings failed")
    Catch ex As Exception
      log.Warn(ex, "Saving Custom Settings failed")
    End Try

    WPFServiceLocator.NotifyUser("Das Layout konnte nicht gespeichert werden.", "_ToastNotification")
  End Sub

  ''' <summary>
  ''' Returns True both for a loaded document and for a newly created one, even when that new one's
  ''' save reports failure; False only when creating it throws.
  ''' </summary>
  Public Async Function Load() As Task(Of Boolean)
    Try
      Dim docinfo = Await TodoServiceLocator.ServiceDB.LoadUserSettings(_ProjectID, _UserID)

      _Instance = Await InternalDBDocument.Factory.[Default].CreateAsync(docinfo)

      Return True
    Catch ex As Exception
      log.Warn(ex, "Loading Custom Settings failed")
    End Try

    Try
      _Instance = New InternalDBDocument(
          New CustomSettings With {
            .ParentID = _ProjectID,
            .UserID = _UserID
            })

      Await SaveAsync()

      Return True
    Catch ex As Exception
      log.Warn(ex, "Creating Custom Settings failed")
    End Try

    Return False
  End Function

End Class

Public Class ProjectSettings
  Inherits CustomSettingsBase

  Public Sub New()
    ' Passes the project ID as the user ID as well, so the settings are keyed by project alone.
    MyBase.New(TodoServiceLocator.SessionContext.Project.ObjectID, TodoServiceLocator.SessionContext.Project.ObjectID)
  End Sub

End Class

Public Class UserSettings
  Inherits CustomSettingsBase

  Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger())

  Sub New()
    MyBase.New(TodoServiceLocator.SessionContext.Project.ObjectID, TodoServiceLocator.SessionContext.User.ObjectID)
  End Sub

  Public Function DefaultLibrarySetup(ByVal descriptor As ViewModel.ILibraryDescriptor, Optional ByVal newSetupKey As String = "") As String
    Dim sc = GetLibrarySetupCollection(descriptor.LibraryID)

    ' An empty key means read; any other value sets the default without saving it.
    If newSetupKey <> "" Then
      sc.DefaultSetupKey = newSetupKey
      WPFServiceLocator.NotifyUser("Das Standardlayout wurde festgelegt.", "_ToastNotification")
      Return newSetupKey
    Else
      Return sc.DefaultSetupKey
    End If
  End Function

End Class

Public Class SetupCollection
  Inherits BehaviorBase

  Public Sub New()
    LibraryID = ""
    DefaultSetupKey = ""
  End Sub

  Public Property LibraryID As String
  Public Property DefaultSetupKey As String

  Private _Setups As BehaviorCollection(Of LibrarySetup)

  Public Property Setups() As BehaviorCollection(Of LibrarySetup)
    Get
      ' Created lazily, so callers always get a list and never Nothing.
      If _Setups Is Nothing Then _Setups = New BehaviorCollection(Of LibrarySetup)()

      Return _Setups
    End Get
    Set(ByVal value As BehaviorCollection(Of LibrarySetup))
      _Setups = value
    End Set
  End Property

End Class
