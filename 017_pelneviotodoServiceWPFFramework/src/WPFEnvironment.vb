' Turns five pieces of configuration text into runtime objects for a WPF client, and lets each be
' reloaded while the client runs. Init wraps five texts in a ConfigurationWrapper each: the
' package's definition, XAML templates, script and behaviors, and the access point's workspace
' XML. Each wrapper prefers a local file under the base path and access point URI over the
' packaged text, then compiles the chosen text through a delegate it is given. RefreshCommand
' recompiles one wrapper or all of them and sends one ClientUpdateMessage for each source it
' reloads. The five resource properties stay Nothing until Init assigns them.
Imports System.Windows.Input
Imports System.Windows.Markup
Imports GalaSoft.MvvmLight
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Behaviors
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.Utils.Resources


Public Class WPFEnvironment
    Inherits ObservableObject
    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())


    ''' <summary>
    ''' The nested wrapper reads _BasePath and _AccessPoint directly through its _Env reference to
    ''' build its target directory.
    ''' </summary>
    Private _BasePath As String
    Private _ResourcePackage As ProjectResources
    Private _AccessPoint As ProjectAccessPoint

    Public Sub New(basepath As String, package As ProjectResources, accessPoint As ProjectAccessPoint)
        _ResourcePackage = package
        _BasePath = basepath
        _AccessPoint = accessPoint

    End Sub
    ''' <summary>
    ''' Returns False at once when the package or the access point is missing. Otherwise each
    ''' wrapper is built in its own Try, so one failure does not stop the others, and any failure
    ''' makes the result False. Compile errors do not reach these Catch blocks, because
    ''' LoadResourceAsync catches them and stores them in LastCompilerException. Only construction
    ''' errors, such as a failed file read or directory creation, make Init return False.
    ''' </summary>
    Public Function Init() As Boolean
        Dim retVal As Boolean = True

        If _ResourcePackage IsNot Nothing AndAlso _AccessPoint IsNot Nothing Then

            Try
                ' Assigns the backing field of the read-only Definition property. Each resource
                ' property is set only here.
                _Definition = New ConfigurationWrapper(Of Definition.DefinitionCollection)(
                         _ResourcePackage.Definition.XMLBody,
                         "definition",
                         "xml",
                         Me,
                         AddressOf CompileAndPrepareDefinition
                         )

            Catch ex As Exception
                log.Error(ex, "Fehler beim Erstellen der Definition")
                retVal = False
            End Try

            Try
                _Templates = New ConfigurationWrapper(Of UserTemplateService)(
                     _ResourcePackage.XAMLResources,
                     "templates",
                     "xaml",
                     Me,
                     Function(source As String)
                         ' On the first load _Templates is still Nothing, because the wrapper's
                         ' constructor has not returned yet. A template error is therefore only
                         ' logged, and loading goes on with whatever dictionary came back. On
                         ' later reloads the error is thrown, and LoadResourceAsync records it.
                         Dim frm As FrameworkException = Nothing
                         Dim dict = WPFHelper.TryGetResourceDictionary(source, frm)
                         If frm IsNot Nothing AndAlso frm IsNot FrameworkException.NoException Then
                             log.Error(frm, "Fehler beim Laden der Templates")
                             If _Templates IsNot Nothing Then Throw frm
                         End If
                         Return Task.FromResult(New UserTemplateService(dict))
                     End Function
                     )
            Catch ex As Exception
                log.Error(ex, "Fehler beim Erstellen der Templates")
                retVal = False
            End Try

            Try
                _Script = New ConfigurationWrapper(Of ScriptingService)(
                        _ResourcePackage.FullScript,
                        "script",
                        "js",
                        Me,
                        Function(source As String) Task.FromResult(New ScriptingService(source))
                        )
            Catch ex As Exception
                log.Error(ex, "Fehler beim Erstellen des Skript-Dienstes")
                retVal = False
            End Try

            Try
                _Workspace = New ConfigurationWrapper(Of ViewModel.WPFCommandCollection)(
                         _AccessPoint.XMLBody,
                         "workspace",
                         "xml",
                         Me,
                         Function(source As String) Task.FromResult(XMLHelper.DeserializeFromString(Of ViewModel.WPFCommandCollection)(source))
                         )

            Catch ex As Exception
                log.Error(ex, "Fehler beim Erstellen der Arbeitsumgebung")
                retVal = False
            End Try

            Try
                _Behavior = New ConfigurationWrapper(Of Behaviors.Dictionary)(
                         _ResourcePackage.BehaviorDefinitions,
                         "behavior",
                         "xml",
                         Me,
                         Function(source As String) Task.FromResult(XMLHelper.DeserializeFromString(Of Behaviors.Dictionary)(source))
                         )
            Catch ex As Exception
                log.Error(ex, "Fehler beim Erstellen der Arbeitsumgebung")
                retVal = False
            End Try

            Return retVal
        End If
        Return False
    End Function


    ''' <summary>
    ''' Prepare runs on the deserialized collection before it is handed out, so callers of
    ''' Definition.Resource get a prepared collection.
    ''' </summary>
    Private Function CompileAndPrepareDefinition(source As String) As Task(Of Definition.DefinitionCollection)
        Dim hc = XMLHelper.DeserializeFromString(Of Definition.DefinitionCollection)(source)
        hc.Prepare()
        Return Task.FromResult(hc)
    End Function

    ''' <summary>
    ''' Takes an Integer that picks what to reload: 0 means all, 1 script, 2 templates, 3
    ''' definition, 4 workspace, 5 behavior. For example, 3 reloads only Definition.
    ''' </summary>
    Public ReadOnly Property RefreshCommand As ICommand = New RelayCommand(Of Integer)(AddressOf RefreshExecute, False)
    ''' <summary>
    ''' Reloads run one after another in the order script, templates, definition, workspace,
    ''' behavior. Each message is sent whether the compile succeeded or not, because the Boolean
    ''' result is ignored. A failure shows only in that wrapper's LastCompilerException.
    ''' </summary>
    Private Async Sub RefreshExecute(which As Integer)

        If (which = 0 OrElse which = 1) AndAlso Script IsNot Nothing Then
            Await Script.LoadResourceAsync()
            ClientUpdateMessage.Send(ClientUpdateMessage.ChangeSources.Script)
        End If

        If (which = 0 OrElse which = 2) AndAlso Templates IsNot Nothing Then
            Await Templates.LoadResourceAsync()
            ClientUpdateMessage.Send(ClientUpdateMessage.ChangeSources.XAMLTemplates)

        End If

        If (which = 0 OrElse which = 3) AndAlso Definition IsNot Nothing Then
            Await Definition.LoadResourceAsync()
            ClientUpdateMessage.Send(ClientUpdateMessage.ChangeSources.ModelDefinition)

        End If

        If (which = 0 OrElse which = 4) AndAlso Workspace IsNot Nothing Then
            Await Workspace.LoadResourceAsync()
            ClientUpdateMessage.Send(ClientUpdateMessage.ChangeSources.Workspace)

        End If

        If (which = 0 OrElse which = 5) AndAlso Behavior IsNot Nothing Then
            Await Behavior.LoadResourceAsync()
            ClientUpdateMessage.Send(ClientUpdateMessage.ChangeSources.Behavior)

        End If
    End Sub


    ''' <summary>
    ''' Keeps both the packaged text and the text in use, and mirrors edits into a file on disk. It
    ''' exposes the compiled result as Resource, and the last compile error as
    ''' LastCompilerException.
    ''' </summary>
    Public Class ConfigurationWrapper(Of TResource)
        Inherits ObservableObject
        Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

        ''' <summary>
        ''' _Original is the text from the package. _Current is the text that is compiled and
        ''' edited, and it comes either from _Original or from the local file.
        ''' </summary>
        Private _Original As String
        Private _Current As String


        Private _Filename As String
        Private _FullFilename As String
        Private _Extension As String

        Private _TargetPath As String

        Private _Env As WPFEnvironment

        Private _Compiler As ResourceCompilerDelegateAsync

        Private _IsUsingLocalCopy As Boolean

        Public Property IsUsingLocalCopy As Boolean
            Get
                Return _IsUsingLocalCopy
            End Get
            Set(value As Boolean)
                [Set](Function() IsUsingLocalCopy, _IsUsingLocalCopy, value)
            End Set
        End Property

        ''' <summary>
        ''' The constructor decides where the text comes from. An existing local file wins and sets
        ''' IsUsingLocalCopy. Otherwise the packaged text is used. Either path compiles the text
        ''' right away.
        ''' </summary>
        Public Sub New(
                content As String,
                filename As String,
                extension As String,
                environmentManager As WPFEnvironment,
                compiler As ResourceCompilerDelegateAsync)

            _Original = content

            _Env = environmentManager
            _Filename = filename
            _Extension = extension
            _Compiler = compiler


            If FileIO.FileSystem.FileExists(FullFilename) Then
                Load()
            Else
                [Restore]()
            End If
        End Sub

        ''' <summary>
        ''' The timestamp has one-second resolution. If a copy in the same second already exists,
        ''' CopyFile does not overwrite it and raises an error, which Store only logs.
        ''' </summary>
        Private Function TimeStamp() As String
            Return DateTime.Now.ToString("yyyy_MM_dd_HH_mm_ss")
        End Function

        Private ReadOnly Property HistoryPath As String
            Get
                Return IO.Path.Combine(TargetPath, "history")
            End Get
        End Property

        Private ReadOnly Property TargetPath As String
            Get

                If _TargetPath = "" Then
                    _TargetPath = IO.Path.Combine(_Env._BasePath, _Env._AccessPoint.AccessPointURI)
                    IO.Directory.CreateDirectory(_TargetPath)
                    IO.Directory.CreateDirectory(HistoryPath)
                End If
                Return _TargetPath

            End Get
        End Property

        ''' <summary>
        ''' For example, filename "script" with extension "js" gives TargetPath\script.js.
        ''' </summary>
        Private ReadOnly Property FullFilename As String
            Get
                If _FullFilename = "" Then
                    Dim name = $"{_Filename}.{_Extension}"
                    _FullFilename = IO.Path.Combine(TargetPath, name)
                End If
                Return _FullFilename
            End Get
        End Property

        ''' <summary>
        ''' Copies the current local file into history under a name like
        ''' script_&lt;timestamp&gt;.js. Nothing happens if no local file exists yet.
        ''' </summary>
        Private Sub Store()
            Dim name = $"{_Filename}_{TimeStamp()}.{_Extension}"
            Dim fname = IO.Path.Combine(HistoryPath, name)
            Try
                If FileIO.FileSystem.FileExists(FullFilename) Then
                    FileIO.FileSystem.CopyFile(FullFilename, fname)
                End If
            Catch ex As Exception
                log.Error(ex, "Error while storing current file in history")
            End Try

        End Sub
        ''' <summary>
        ''' Overwrites the local file with _Current. Errors are logged and not passed on.
        ''' </summary>
        Private Sub Save()
            Try
                FileIO.FileSystem.WriteAllText(FullFilename, _Current, False)
            Catch ex As Exception
                log.Error(ex, "Error while saving current file contents")
            End Try

        End Sub

        ''' <summary>
        ''' Only an empty specific reads a file. The text is written to _Current through [Set]
        ''' rather than through the Content setter, so loading does not trigger Save.
        ''' </summary>
        Private Sub Load(Optional specific As String = "")
            If specific = "" Then
                Dim name = FullFilename
                Dim fileContent = FileIO.FileSystem.ReadAllText(name)
                IsUsingLocalCopy = True
                [Set](Function() Content, _Current, fileContent)
                Call LoadResource()
            End If
        End Sub

        ''' <summary>
        ''' Goes back to the packaged text and recompiles it without touching the file on disk. A
        ''' local file that already exists will still be preferred the next time a wrapper is built.
        ''' </summary>
        Sub Restore()

            [Set](Function() Content, _Current, _Original)
            IsUsingLocalCopy = False
            Call LoadResource()
        End Sub

        Public ReadOnly Property LastCompilerException As Exception
        ''' <summary>
        ''' Lazily compiles on first access when no resource exists yet, for example after a failed
        ''' compile.
        ''' </summary>
        Public ReadOnly Property Resource As TResource
            Get
                If _Resource Is Nothing Then
                    Call LoadResource()
                End If
                Return _Resource
            End Get
        End Property

        Private _Resource As TResource


        ''' <summary>
        ''' The setter saves to disk only when the value actually changes, because [Set] returns
        ''' False for an equal value. It does not recompile and does not change IsUsingLocalCopy.
        ''' RefreshCommand is what picks up the new text.
        ''' </summary>
        Public Property Content As String
            Get
                Return _Current
            End Get
            Set(value As String)
                If [Set](Function() Content, _Current, value) Then
                    Save()

                End If
            End Set
        End Property
        ''' <summary>
        ''' Fire-and-forget wrapper for callers that cannot await. With compilers that return a
        ''' finished task, such as every one in Init, the resource is set before this returns.
        ''' </summary>
        Private Async Sub LoadResource()

            Await LoadResourceAsync()

        End Sub

        ''' <summary>
        ''' On success, Resource is updated through [Set] so bindings are notified. On any
        ''' exception, the error is wrapped with the file name, published in LastCompilerException,
        ''' and False is returned.
        ''' </summary>
        Friend Async Function LoadResourceAsync() As Task(Of Boolean)
            Try

                Dim obj = Await _Compiler(_Current)

                [Set](Function() Resource, _Resource, obj)
            Catch ex As Exception
                [Set](Function() LastCompilerException, _LastCompilerException,
                    New FrameworkException($"Exception while compiling {_Filename}", ex))

                Return False
            End Try
            ' Clears the error by assigning the field directly, so no change notification is
            ' raised for LastCompilerException here.
            _LastCompilerException = FrameworkException.NoException
            Return True
        End Function


        ''' <summary>
        ''' Turns source text into the resource. Every compiler in Init returns an already finished
        ''' task.
        ''' </summary>
        Public Delegate Function ResourceCompilerDelegateAsync(source As String) As Task(Of TResource)

    End Class

#Region "Resourcen"

    ReadOnly Property Definition As ConfigurationWrapper(Of DefinitionCollection)
    ReadOnly Property Workspace As ConfigurationWrapper(Of ViewModel.WPFCommandCollection)
    ReadOnly Property Templates As ConfigurationWrapper(Of UserTemplateService)
    ReadOnly Property Script As ConfigurationWrapper(Of ScriptingService)
    ReadOnly Property Behavior As ConfigurationWrapper(Of Behaviors.Dictionary)

#End Region


End Class
