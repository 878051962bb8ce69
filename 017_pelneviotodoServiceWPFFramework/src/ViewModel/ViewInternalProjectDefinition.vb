' Backs the view of one project header by building a resource provider from the project, compiling
' its root definition asynchronously, and exposing the definition text and merged XAML, behavior
' and script resources that result. The same provider feeds a data model provider, which in turn
' configures the project database used by the create, backup and restore commands. Check-in takes
' a version, a comment and a deployment stage. The version defaults to the project's last version
' with the patch bumped. A new resource item is stored once the provider accepts the check-in.
' Refreshing clears the provider's caches, runs the base refresh, then reloads the definition so
' the exposed texts are rebuilt.
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.ViewModel
Imports pelnevio.Common.Utilities

Namespace ViewModel

Public Class ViewInternalProjectDefinition
    Inherits ViewInternalObjectBase

    Private Shared ReadOnly log As New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger())

    ''' <summary>
    ''' Target viewed as the project header given to the constructor; the providers and database
    ''' below all derive from it.
    ''' </summary>
    Private ReadOnly Property Project As ProjectHeader
        Get
            Return Me.Target
        End Get
    End Property

#Region "Definitionen"

    Dim _DefinitionProvider As ServiceResourceProvider
    Public ReadOnly Property DefinitionProvider As ServiceResourceProvider
        Get
            ' Built once on first access. When the project has a model assembly, it is appended to
            ' the shared serialization assemblies handed to the provider; otherwise only the
            ' shared list is passed.
            If _DefinitionProvider Is Nothing Then
                If Project.ModelAssembly IsNot Nothing Then

                    _DefinitionProvider = New ServiceResourceProvider(Project, TodoServiceLocator.ServiceDB, TodoServiceLocator.SerializationAssemblies.Concat(
                                                                      {Project.ModelAssembly}))
                Else
                    _DefinitionProvider = New ServiceResourceProvider(Project, TodoServiceLocator.ServiceDB, TodoServiceLocator.SerializationAssemblies)

                End If
            End If

            Return _DefinitionProvider
        End Get
    End Property

    ''' <summary>
    ''' Gives the base class the project's identity as the header's object ID.
    ''' </summary>
    Friend Overrides Function _GetProjectID() As String

        Return Project.ObjectID

    End Function


    ''' <summary>
    ''' Async value whose loader compiles the root definition; each load also refreshes the
    ''' definition text and merged resources through OnLoadCompleted.
    ''' </summary>
    Private ReadOnly _DefinitionAsync As New NewAsyncValueBase(Of Definition.DefinitionCollection)(AddressOf _LoadDefinition)
    Public ReadOnly Property DefinitionAsync As NewAsyncValueBase(Of Definition.DefinitionCollection)
        Get
            Return _DefinitionAsync
        End Get
    End Property

    Private Function _LoadDefinition() As Threading.Tasks.Task(Of Definition.DefinitionCollection)
        ' The continuation runs once the provider's task ends, and its return value becomes this
        ' value's result.
        Return Me.DefinitionProvider.GetRootDefinitionAsync(True).ContinueWith(AddressOf Me.OnLoadCompleted)
    End Function

    ''' <summary>
    ''' IsCompleted is also true for faulted or canceled tasks; reading Result on those throws, so
    ''' the exception surfaces from this continuation.
    ''' </summary>
    Private Function OnLoadCompleted(arg As Threading.Tasks.Task(Of Definition.DefinitionCollection)) As Definition.DefinitionCollection
        If arg.IsCompleted Then
            ' Clears the script engine; ScriptEngine is raised below so bindings re-read it.
            Me._ScriptEngine = Nothing
            If (arg.Result IsNot Nothing) Then
                ' On success, the shown definition is the compiled collection serialized back to
                ' XML.
                Me.DefinitionFull = XMLHelper.SerializeToString(arg.Result)
            Else
                ' With no result, the raw XML source carried by a DefinitionException is shown
                ' instead; any other error type leaves the previous text in place.
                Dim defException = TryCast(Me.DefinitionProvider.LastCompilationError, DefinitionException)
                If defException IsNot Nothing Then Me.DefinitionFull = defException.RAWXMLSource
            End If
            ' The merged texts go straight into backing fields, hence the explicit notifications
            ' that follow; DefinitionFull notifies through its own setter.
            Me._XAMLResourcesFull = Me.DefinitionProvider.MergedXAML
            Me._BehaviorResourcesFull = Me.DefinitionProvider.MergedBehavior
            Me._ScriptResourcesFull = Me.DefinitionProvider.MergedScript

            Me.RaisePropertyChanged(NameOf(XAMLResourcesFull))
            Me.RaisePropertyChanged(NameOf(BehaviorResourcesFull))
            Me.RaisePropertyChanged(NameOf(ScriptResourcesFull))
            Me.RaisePropertyChanged(NameOf(ScriptEngine))
        End If

        Return arg.Result
    End Function

    Private _DefinitionFull As String
    Public Property DefinitionFull As String
        Get
            Return Me._DefinitionFull
        End Get
        Set(value As String)

            ' MvvmLight's Set assigns and raises PropertyChanged only when the value actually
            ' differs.
            Me.Set(Function() Me.DefinitionFull, Me._DefinitionFull, value)
        End Set
    End Property

    Private _XAMLResourcesFull As String
    Public ReadOnly Property XAMLResourcesFull As String
        Get
            Return Me._XAMLResourcesFull
        End Get
    End Property

    Private _BehaviorResourcesFull As String
    Public ReadOnly Property BehaviorResourcesFull As String
        Get
            Return Me._BehaviorResourcesFull
        End Get
    End Property

    Private _ScriptResourcesFull As String
    Public ReadOnly Property ScriptResourcesFull As String
        Get
            Return Me._ScriptResourcesFull
        End Get
    End Property

    Private _ScriptEngine As ViewScriptEngine
    Public ReadOnly Property ScriptEngine As ViewScriptEngine
        Get
            Return Me._ScriptEngine
        End Get
    End Property

    Public Sub New(modelObject As ProjectHeader, displayContext As WorkspaceContext, desc As ViewModelDescriptorBase)
        MyBase.New(modelObject, displayContext, desc)
    End Sub

#End Region

#Region "Checkin"

    ''' <summary>
    ''' Held as a parsed semantic version; the string property is what the view binds to.
    ''' </summary>
    Private _CheckInVersion As SemanticVersioning.SemVersion
    Public Property CheckInVersion As String
        Get
            ' Defaults to the last version with the patch incremented, e.g. 1.4.2 becomes 1.4.3.
            ' Major and minor are kept, and no prerelease or build part is carried over.
            If Me._CheckInVersion Is Nothing Then
                With Me.Project.LastVersion

                    Me._CheckInVersion = New SemanticVersioning.SemVersion(.Major, .Minor, .Patch + 1)
                End With
            End If

            Return Me._CheckInVersion.ToString
        End Get
        Set(value As String)
            ' Parse throws on text that is not a semantic version, leaving the stored version
            ' unchanged.
            Me._CheckInVersion = SemanticVersioning.SemVersion.Parse(value)
            Me.RaisePropertyChanged(NameOf(CheckInVersion))
        End Set
    End Property

    Private _CheckInComment As String
    Public Property CheckInComment As String
        Get
            Return Me._CheckInComment
        End Get
        Set(value As String)
            Me._CheckInComment = value
        End Set
    End Property

    ''' <summary>
    ''' Starts at Deployed until another stage is chosen.
    ''' </summary>
    Private _CheckInStatus As Enumerations.DeploymentStages = Enumerations.DeploymentStages.Deployed
    Public Property CheckInStatus As Enumerations.DeploymentStages
        Get
            Return Me._CheckInStatus
        End Get
        Set(value As Enumerations.DeploymentStages)
            Me.Set(Function() Me.CheckInStatus, Me._CheckInStatus, value)

        End Set
    End Property


    Private ReadOnly _PackageCommand As GalaSoft.MvvmLight.CommandWpf.RelayCommand = New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf PackageExecute, AddressOf PackageCanExecute)
    Public ReadOnly Property PackageCommand As GalaSoft.MvvmLight.CommandWpf.RelayCommand
        Get
            Return Me._PackageCommand
        End Get
    End Property

    Private Function PackageCanExecute() As Boolean

        ' Packaging is enabled only while the provider's last compilation error is the NoException
        ' marker type.
        Return ((TypeOf Me.DefinitionProvider.LastCompilationError Is NoException))

    End Function

    ''' <summary>
    ''' Creates a new resource item and lets the provider check the definition into it with the
    ''' current comment and version. On success, the item is stamped with version and stage, saved
    ''' as the current document, and the user is notified. A false check-in saves nothing.
    ''' </summary>
    Private Async Sub PackageExecute()
        Dim resources = CType(Await Me._MakeNewItem(GetType(ProjectResources)), ProjectResources)

        If Await Me.DefinitionProvider.CheckInDefinition(resources, Me.CheckInComment, Me._CheckInVersion) Then
            resources.Version = Me._CheckInVersion
            resources.DeploymentStage = Me.CheckInStatus

            Await TodoServiceLocator.ServiceDB.SaveAsync(New InternalDBDocument(resources), pelnevio.Common.Utilities.Json.DocumentStati.Current)

            ' The toast shows the version string taken from the stored definition.
            WPFServiceLocator.NotifyUser(String.Format("Checkin von Version {0} erfolgreich.", resources.Definition.StringVersion), "_ToastNotification")
        End If
    End Sub


#End Region

#Region "Datenmodell"


    ''' <summary>
    ''' Created on first use around the definition provider, so it shares that provider's compiled
    ''' state.
    ''' </summary>
    Dim _DMP As DataModelProvider

    Public ReadOnly Property DataModelProvider As DataModelProvider
        Get
            If _DMP Is Nothing Then
                _DMP = New DataModelProvider(Me.DefinitionProvider)
            End If
            Return _DMP
        End Get
    End Property

    Private _DefaultValueProvider As IDefaultValueProvider
    Public ReadOnly Property DefaultValueProvider As IDefaultValueProvider
        Get
            Return Me._DefaultValueProvider
        End Get
    End Property

#End Region

#Region "Datenbank"

    ''' <summary>
    ''' Configuration kept alongside the database it was built for.
    ''' </summary>
    Dim _DBConf As DBAccess.CustomerDB.Config
    Dim _ProjectDB As DBAccess.CustomerDB
    Public ReadOnly Property ProjectDB As DBAccess.CustomerDB
        Get
            If Me._ProjectDB Is Nothing Then
                Me._DBConf = New WPFServiceLocator.CustomerDBConfiguration(Me.Project.DataCollectionName) With {
                    .LegacyMode = False,
                    .DatabaseName = "todo.service"
                }

                Me._DBConf.ModelProvider = Me.DataModelProvider
                Me._ProjectDB = New DBAccess.CustomerDB(Me._DBConf, New DBAccess.NoCache, WPFServiceLocator.Messenger)

            End If

            Return Me._ProjectDB

        End Get

    End Property

    ''' <summary>
    ''' Opens a backup view over the project database; reading ProjectDB here creates it if needed.
    ''' </summary>
    Private ReadOnly _BackupDatabaseCommand As New GalaSoft.MvvmLight.CommandWpf.RelayCommand(Sub()

                                                                                                  WPFServiceLocator.CallIntoView(New DatabaseBackupView(ProjectDB))
                                                                                              End Sub, False)
    Public ReadOnly Property BackupDatabaseCommand As GalaSoft.MvvmLight.CommandWpf.RelayCommand
        Get
            Return Me._BackupDatabaseCommand
        End Get
    End Property

    Private ReadOnly _RestoreDatabaseCommand As New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf RestoreDatabaseExecute)
    Public ReadOnly Property RestoreDatabaseCommand As GalaSoft.MvvmLight.CommandWpf.RelayCommand
        Get
            Return Me._RestoreDatabaseCommand
        End Get
    End Property

    ''' <summary>
    ''' Asks for a zip archive and then for the backup's password, and opens a restore view over the
    ''' project database. An empty path skips the restore. Any exception is logged as a warning and
    ''' not rethrown.
    ''' </summary>
    Private Sub RestoreDatabaseExecute()

        Try
            Dim zipfile = FileEncryption.ChooseFile("Backup Archiv (.zip)|*.zip")
            If zipfile <> "" Then
                WPFServiceLocator.CallIntoView(DatabaseRestoreView.FromZipFile(zipfile, TextInputBox.GetResult("Kennwort der Sicherung:"), Me.ProjectDB))
            End If
        Catch ex As Exception
            log.Warn(ex, "Error while Restoring Database")
        End Try

    End Sub

    Private ReadOnly _CreateDatabaseCommand As New GalaSoft.MvvmLight.CommandWpf.RelayCommand(AddressOf CreateDatabaseExecute)
    Public ReadOnly Property CreateDatabaseCommand As GalaSoft.MvvmLight.CommandWpf.RelayCommand
        Get
            Return Me._CreateDatabaseCommand
        End Get
    End Property

    ''' <summary>
    ''' Runs only when a collection name is set. Yes creates it with throughput 400, No passes -1
    ''' (the same value Throughput holds when none is assigned), and Cancel does nothing.
    ''' </summary>
    Private Async Sub CreateDatabaseExecute()
        If Me.Project.DataCollectionName <> "" Then
            Select Case MsgBox("Möchten Sie die Collection " & Me.Project.DataCollectionName & " MIT dediziertem Durchsatz erstellen?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, "Collection erstellen")
                Case MsgBoxResult.Yes
                    Await Me.ProjectDB.CreateNewAsync(400)
                    MsgBox("Done")
                Case MsgBoxResult.No
                    Await Me.ProjectDB.CreateNewAsync(-1)
                    MsgBox("Done")
            End Select
        End If
    End Sub

    Private _TargetDatabase As String
    ''' <summary>
    ''' Plain setter without change notification, so bound views are not told when code changes it.
    ''' </summary>
    Public Property TargetDatabase As String
        Get
            Return Me._TargetDatabase
        End Get
        Set(value As String)
            Me._TargetDatabase = value
        End Set
    End Property

    Private _MovedObjects As ObjectModel.ObservableCollection(Of MoveResult)
    Public ReadOnly Property MovedObjects As ObjectModel.ObservableCollection(Of MoveResult)
        Get
            ' Created on first read, so callers always get a collection rather than Nothing.
            If Me._MovedObjects Is Nothing Then
                Me._MovedObjects = New ObjectModel.ObservableCollection(Of MoveResult)
            End If
            Return Me._MovedObjects
        End Get
    End Property


    Private _AssignThroughput As Boolean = False
    Public Property AssignThroughput As Boolean
        Get
            Return Me._AssignThroughput
        End Get
        Set(value As Boolean)
            ' Toggling drives Throughput: on sets 400, off sets -1, matching the two values
            ' CreateDatabaseExecute passes.
            If value <> Me._AssignThroughput Then
                Me._AssignThroughput = value
                If Me._AssignThroughput Then
                    Me.Throughput = 400
                Else
                    Me.Throughput = -1

                End If
                Me.RaisePropertyChanged(NameOf(AssignThroughput))
            End If

        End Set
    End Property

    ''' <summary>
    ''' -1 stands for no assigned throughput; the setter raises only on an actual change.
    ''' </summary>
    Private _Throughput As Integer = -1
    Public Property Throughput As Integer
        Get
            Return Me._Throughput
        End Get
        Set(value As Integer)
            If value <> Me._Throughput Then
                Me._Throughput = value
                Me.RaisePropertyChanged(NameOf(Throughput))
            End If
        End Set
    End Property


    Private _ObjectsToMove As Integer
    ''' <summary>
    ''' Like TargetDatabase, stored without change notification.
    ''' </summary>
    Public Property ObjectsToMove As Integer
        Get
            Return Me._ObjectsToMove
        End Get
        Set(value As Integer)
            Me._ObjectsToMove = value

        End Set
    End Property

    ''' <summary>
    ''' Caches are cleared first so neither the base refresh nor the reload reuses cached results.
    ''' The definition is reloaded after the base refresh, and the base result is returned
    ''' regardless of what the reload produced.
    ''' </summary>
    Protected Overrides Async Function _RefreshAsync() As Threading.Tasks.Task(Of Boolean)

        Me.DefinitionProvider.ClearCaches()

        Dim res = Await MyBase._RefreshAsync
        Await Me.DefinitionAsync.LoadValueAsync
        Return res
    End Function

#End Region


End Class

End Namespace
