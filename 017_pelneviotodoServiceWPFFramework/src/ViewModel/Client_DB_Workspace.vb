' Defines two workspace view models, one for customers and one for developers, that plug into
' ViewWorkspaceBase by supplying a database, a command list, initial panes and an async start-up
' step. The customer workspace reopens panes saved in the user's initial_views.xml, sets the
' current user as the owner for data access, prepares attachments and templates, then runs
' auto-start panes and the changelog. The developer workspace keeps a list of open documents that
' changes only in response to DevDocumentCommand messages sent through the shared messenger.
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.DO
Imports pelnevio.todoService.DBAccess
Imports pelnevio.todoService.ServiceModel
Imports pelnevio.todoService.WPFFramework.ViewModel
Imports pelnevio.todoService.Common.ViewModel.ViewModelDescriptorBase
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.ViewModel
Imports pelnevio.Common.WPFControls
Imports System.IO
Imports System.Runtime.Caching
Imports System.Collections.ObjectModel
Imports System.IO.Path

Namespace ViewModel
	Public Class ViewCustomerWorkspace
		Inherits ViewWorkspaceBase

		Shared Shadows ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)
		Overrides ReadOnly Property WorkingDB As CosmosDBBase
			Get
				' Customer panes read from and write to the customer database, not the service
				' database used by the developer workspace.
				Return TodoServiceLocator.CustomerDB
			End Get
		End Property

		Public ReadOnly Property Cache As ServiceObjectCache
			Get
				Return TodoServiceLocator.GetService(Of ServiceObjectCache)()
			End Get
		End Property

		Sub New(modelObject As CustomerWorkspace, displayContext As WorkspaceContext, desc As ViewModelDescriptorBase)
			MyBase.New(modelObject, displayContext, desc)
		End Sub

		Dim _IsTabViewEnabled As Boolean = False
		Property IsTabViewEnabled As Boolean
			Get
				Return _IsTabViewEnabled
			End Get
			Set(value As Boolean)
				If _IsTabViewEnabled <> value Then
					_IsTabViewEnabled = value
				End If
				RaisePropertyChanged("IsTabViewEnabled")
			End Set
		End Property


		Shared _lock As New Object
		Protected Overrides Function LoadCommands() As IEnumerable(Of WPFCommandBase)
			Return WPFServiceLocator.ClientEnvironment.Workspace.Resource.Items.Where(Function(C) TodoServiceLocator.Accessible(C))
		End Function


		Private Function SaveUserWorkspacePath() As String
			Return WPFServiceLocator.UserFile("initial_views.xml")
		End Function
		''' <summary>
		''' Each saved descriptor becomes a PaneWrapper holding a factory delegate, so the view
		''' model is created later by the factory rather than here. If the file does not exist, the
		''' result is empty.
		''' </summary>
		Protected Overrides Function _LoadInitialViews() As List(Of PaneWrapper)
			Dim result As New List(Of PaneWrapper)

			If File.Exists(SaveUserWorkspacePath()) Then
				Dim saved = XMLHelper.LoadFromFile(Of ViewModelCollection)(SaveUserWorkspacePath())
				For Each viewToOppen In saved
					result.Add(PaneWrapper.Make(Function() TodoServiceLocator.ViewModelFactory.CreateNewAsync(viewToOppen), ""))
				Next
			End If
			Return result
		End Function


		Private Sub ShowAutostartDescriptors()
			' Each command runs in its own Try, so one failing auto-start pane does not stop the
			' others. The changelog check follows once the loop ends.
			For Each CurrentCommand In MainMenuCommands
				Try
					If TypeOf CurrentCommand Is OpenPaneCommand Then
						With CType(CurrentCommand, OpenPaneCommand)
							' A command runs only if its descriptor has the AutoStart flag, the
							' user may access it, and CanExecute agrees.
							If .ViewModel.Flags.HasFlag(ViewModelDescriptorFlags.AutoStart) AndAlso TodoServiceLocator.Accessible(CurrentCommand) AndAlso .CanExecute(Nothing) Then
								.Execute(Nothing)

							End If
						End With

					End If
				Catch e As Exception
					log.Warn("Trying to run Autostart")
				End Try
			Next

			ShowChangelog()
		End Sub


		''' <summary>
		''' A manual call always shows the changelog and leaves the settings alone. Otherwise it
		''' shows only when the stored LastShownUpdate is earlier than the changelog's LastChange.
		''' </summary>
		Private Sub ShowChangelog(Optional manual As Boolean = False)
			If manual Then
				WPFServiceLocator.CallIntoView(ViewMarkdown.Changelog)
				Return
			End If
			If WPFServiceLocator.ClientSettings.LastShownUpdate.Value < WPFServiceLocator.CurrentChangelog.LastChange Then
				' The stored time is set to now and saved before the view opens, so the next start
				' finds it later than LastChange and skips the changelog until a newer change
				' appears.
				WPFServiceLocator.ClientSettings.LastShownUpdate.Value = Date.Now
				WPFServiceLocator.ClientSettings.Save()
				WPFServiceLocator.CallIntoView(ViewMarkdown.Changelog)
			End If

		End Sub

		Dim _MainCommands As ObservableCollection(Of WPFCommandBase)
		ReadOnly Property MainCommands As ObservableCollection(Of WPFCommandBase)
			Get
				If _MainCommands Is Nothing Then
					_MainCommands = New ObservableCollection(Of WPFCommandBase)
				End If
				Return _MainCommands
			End Get
		End Property

		Protected Overrides Async Function _InitWorkSpace() As Task(Of Boolean)
			Try
				Dim U = Await WPFServiceLocator.CustomerObjects.GetUserID()

				' The owner ID is set on both ServiceObject and the DB formatter before any
				' auto-start pane runs.
				ServiceModel.ServiceObject.OwnerID = U.DocumentID
				DBAccess.Expressions.DBItemFormatter.OwnerID = U.DocumentID
				Dim Tmp As ObservableCollection(Of ViewAttachment) = WPFServiceLocator.TemplateAttachments.AttachmentList.Value
				' AttachmentList.Value is read first, then the code waits for the list to finish
				' loading, with 2000 passed as the limit. The attachment cache is cleared only
				' after that wait.
				Await WPFServiceLocator.TemplateAttachments.AttachmentList.WaitUntilLoaded(2000)
				WPFServiceLocator.ClearAttachmentCache()
				Await ViewScribanGeneratorBase(Of ViewServiceObject).Init()
				WPFServiceLocator.NotifyUser("Synchronisiere Cache ", "_MainStatusBar")

				ShowAutostartDescriptors()

				Return True
			Catch e As Exception
				' Any failure in the steps above returns False instead of throwing, and auto-start
				' is skipped.
				Return False
			End Try

		End Function
	End Class

	Public Class ViewDeveloperWorkspace
		Inherits ViewWorkspaceBase

		Public Class DevDocumentCommand
			Public Enum CommandTypes
				CloseThis
				CloseAllButThis
				CloseAll
				SelectOrOpen
			End Enum

			Public CommandType As CommandTypes
			Public Document As ViewInternalObjectBase

			Private Sub New(doc As ViewInternalObjectBase, closetype As CommandTypes)
				Document = doc
				CommandType = closetype
			End Sub

			''' <summary>
			''' Callers pass only a document. CommandType defaults to CloseThis.
			''' </summary>
			Public Shared Sub Send(doc As ViewInternalObjectBase, Optional commandType As CommandTypes = CommandTypes.CloseThis)
				Dim msg As New DevDocumentCommand(doc, commandType)
				WPFServiceLocator.Messenger.Send(msg)
			End Sub
		End Class


		Sub New(modelObject As DeveloperWorkspace, displayContext As WorkspaceContext, desc As ViewModelDescriptorBase)
			MyBase.New(modelObject, displayContext, desc)
			WPFServiceLocator.Messenger.Register(Of DevDocumentCommand)(Me, AddressOf DocumentCommandRecieved, False)
		End Sub

		Private Sub DocumentCommandRecieved(obj As DevDocumentCommand)
			Select Case obj.CommandType
				Case DevDocumentCommand.CommandTypes.CloseThis
					OpenedFiles.Remove(obj.Document)
				Case DevDocumentCommand.CommandTypes.CloseAllButThis
					' The given document is added back after the clear even if it was not open, so
					' it becomes the only entry.
					OpenedFiles.Clear()
					OpenedFiles.Add(obj.Document)
				Case DevDocumentCommand.CommandTypes.CloseAll
					OpenedFiles.Clear()
				Case DevDocumentCommand.CommandTypes.SelectOrOpen
					' Documents are matched by ID, not by reference. If an entry with that ID is
					' already open, the new instance is discarded and the open one is brought to
					' the foreground.
					Dim existing = OpenedFiles.FirstOrDefault(Function(vm) vm.ID = obj.Document.ID)
					If existing Is Nothing Then
						OpenedFiles.Add(obj.Document)
						obj.Document.IsInForeground = True
					ElseIf TypeOf existing Is ViewInternalObjectBase Then
						DirectCast(existing, ViewInternalObjectBase).IsInForeground = True
					End If
			End Select
		End Sub

		Dim _Dock As Xceed.Wpf.AvalonDock.DockingManager
		Property Dock As Xceed.Wpf.AvalonDock.DockingManager
			Get
				Return _Dock
			End Get
			Set(value As Xceed.Wpf.AvalonDock.DockingManager)
				[Set](Function() Dock, _Dock, value)
			End Set
		End Property

		Dim _Tools As ObservableCollection(Of ViewModelBase)
		Public ReadOnly Property Tools As ObservableCollection(Of ViewModelBase)
			Get
				' The project browser is a shared singleton, while each workspace gets its own
				' SnippetGenerator.
				If _Tools Is Nothing Then
					_Tools = New ObservableCollection(Of ViewModelBase)
					_Tools.Add(ProjectBrowserView.Singleton)
					_Tools.Add(New SnippetGenerator())
				End If

				Return _Tools
			End Get
		End Property
		Dim _OpenedFiles As ObservableCollection(Of ViewModelBase)
		Public ReadOnly Property OpenedFiles As ObservableCollection(Of ViewModelBase)
			Get
				If _OpenedFiles Is Nothing Then
					_OpenedFiles = New ObservableCollection(Of ViewModelBase)


				End If

				Return _OpenedFiles
			End Get
		End Property


		Protected Overrides Function _LoadInitialViews() As List(Of PaneWrapper)
			return New List(Of PaneWrapper)
		End Function

		Overrides ReadOnly Property WorkingDB As CosmosDBBase
			Get
				Return TodoServiceLocator.ServiceDB
			End Get
		End Property

		Protected Overrides Function LoadCommands() As IEnumerable(Of WPFCommandBase)

			' With developer tools on, the commands are read from the XML body of the resource
			' definition named test_commands. First throws if that definition is absent. With the
			' setting off, no commands are offered.
			If DebugSettings.ShowDeveloperTools Then Return XMLHelper.DeserializeFromString(Of WPFCommandCollection)(CosmosDBResources.Resources.GetDefinitions.First(Function(x) x.Name = "test_commands").Body).Items
			Return Enumerable.Empty(Of WPFCommandBase)
		End Function

		Protected Overrides Function _InitWorkSpace() As Task(Of Boolean)
			Return Task.FromResult(True)
		End Function
	End Class


End Namespace
