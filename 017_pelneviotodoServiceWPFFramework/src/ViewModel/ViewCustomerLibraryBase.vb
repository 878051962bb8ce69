' Provides an abstract WPF library view model over service objects. It adds switchable setups,
' tracking of changed objects with confirmation prompts for saving or reverting, and a command
' that creates new objects. Setups are gathered lazily from the descriptor and from project and
' user settings. Choosing a setup updates each setup's selected flag and then calls an overridable
' hook. Subclasses supply view creation, dirty checks and saving. Two small types follow: a grid
' group description that groups rows by formatted value, and a holder pairing an ID with a JSON
' model.
Imports System.Windows.Input
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.ViewModel
Imports Microsoft.Azure.Documents
Imports NLog
Imports Xceed.Wpf.DataGrid

Namespace ViewModel
	Public MustInherit Class ViewCustomerLibraryBase(Of TViewModel As {ViewModelBase, IModelWrapper, IViewModel(Of ServiceModel.ServiceObject)}) : Inherits LibraryBase(Of ServiceModel.ServiceObject, TViewModel)


		Private Shared ReadOnly log As New LogService(LogManager.GetCurrentClassLogger())

		Protected MustOverride Function GetValueFromViewModel(item As TViewModel, field As FieldDefinitions.FieldDescriptionBase) As ObservableValueBase

		Protected MustOverride Function _MatchView(id As DatabaseObjectIdentity, view As TViewModel) As Boolean

		''' <summary>
		''' Each stored document is turned into a service object through ObjectLoadService.
		''' </summary>
		Protected Overrides Function _ModelFactory(document As Document) As ServiceModel.ServiceObject
			Return ObjectLoadService.CreateServiceObjectFromDocument(document)
		End Function

		Public Sub New(desc As ViewModelDescriptorBase)
			MyBase.New(desc)
		End Sub

		Private _SetSelectedSetupCommand As ICommand = New RelayCommand(Of ViewLibrarySetup)(
			Sub(setup)
				Me.SelectedSetup = setup
			End Sub)

		Public ReadOnly Property SetSelectedSetupCommand As ICommand
			Get
				Return Me._SetSelectedSetupCommand
			End Get
		End Property

		Private _SetDefaultSetupCommand As ICommand = New RelayCommand(Of ViewLibrarySetup)(AddressOf SetDefaultSetupExecute)

		''' <summary>
		''' Stores the chosen key as this descriptor's default in user settings, then recomputes
		''' IsDefault on every setup so only those whose key matches stay default.
		''' </summary>
		Private Sub SetDefaultSetupExecute(obj As ViewLibrarySetup)
			WPFServiceLocator.UserSettings.DefaultLibrarySetup(Me.FromDescriptor, obj.Setup.Key)
			For Each setup In Me.AllSetups
				setup.IsDefault = setup.Setup.Key = obj.Setup.Key
			Next
		End Sub

		Public ReadOnly Property SetDefaultSetupCommand As ICommand
			Get
				Return Me._SetDefaultSetupCommand
			End Get
		End Property

		Public ReadOnly Property AppliedSetup As LibrarySetup
			Get
				' Reads the backing field rather than SelectedSetup, so it returns Nothing instead
				' of triggering the getter's automatic choice.
				Return Me._SelectedSetup?.Setup

			End Get
		End Property

		Private _SelectedSetup As ViewLibrarySetup

		Public Property SelectedSetup As ViewLibrarySetup
			Set(value As ViewLibrarySetup)
				' Set returns True only when the value actually changed, so assigning the current
				' setup again does not rerun OnSetupChanged.
				If MyBase.Set(Function() Me.SelectedSetup, _SelectedSetup, value) Then
					OnSetupChanged()
				End If
			End Set
			Get
				' On first read, the default setup is picked lazily. First with a predicate throws
				' when no setup is default, and the catch then falls back to the first setup.
				' OnSetupChanged reads SelectedSetup again, but the field is already filled by
				' then, so this branch is not re-entered.
				If _SelectedSetup Is Nothing AndAlso AllSetups.Count > 0 Then
					Try
						Me._SelectedSetup = AllSetups.First(Function(s) s.IsDefault)
					Catch ex As Exception
						Me._SelectedSetup = AllSetups.First
					End Try
					Call Me.OnSetupChanged()
				End If
				Return _SelectedSetup
			End Get
		End Property

		Private _Setups As List(Of ViewLibrarySetup)

		Public ReadOnly Property AllSetups As IEnumerable(Of ViewLibrarySetup)
			Get
				' The list is built once and cached. Its order is descriptor presets, then project
				' setups, then user setups. For example, with keys A, B and C and a stored default
				' of B, only B is marked default. With a stored key of "" or an unknown key, none
				' match, and the first setup becomes default.
				If _Setups Is Nothing Then
					_Setups = New List(Of ViewLibrarySetup)
					Dim defaultSetupKey As String = WPFServiceLocator.UserSettings.DefaultLibrarySetup(Me.FromDescriptor, "")
					' When the descriptor is not an ILibraryDescriptor, the list stays empty and
					' SelectedSetup keeps returning Nothing.
					If TypeOf Me.FromDescriptor Is ILibraryDescriptor Then

						With DirectCast(Me.FromDescriptor, ILibraryDescriptor)
							_Setups.AddRange(
								.Setups.Select(Function(Setup) New ViewLibrarySetup(Setup.Resolve(Of LibrarySetup), ViewLibrarySetup.Sources.Preset, Me.FromDescriptor)))
							_Setups.AddRange(
							WPFServiceLocator.ProjectSettings.GetSetups(.LibraryID).Select(Function(Setup) New ViewLibrarySetup(Setup, ViewLibrarySetup.Sources.CustomProject, Me.FromDescriptor)))
							_Setups.AddRange(
							WPFServiceLocator.UserSettings.GetSetups(.LibraryID).Select(Function(Setup) New ViewLibrarySetup(Setup, ViewLibrarySetup.Sources.CustomUser, Me.FromDescriptor)))
						End With
					End If
					For Each s In _Setups
						s.IsDefault = s.Setup.Key = defaultSetupKey
					Next

					If _Setups.Count > 0 AndAlso _Setups.All(Function(s) Not s.IsDefault) Then
						_Setups.First.IsDefault = True
					End If
				End If
				Return _Setups
			End Get
		End Property

		Private Sub OnSetupChanged()
			For Each UsagePreset In Me.AllSetups
				' Setups are compared by UniqID, so exactly the setup or setups sharing the
				' selected one's UniqID are flagged selected before the hook runs.
				UsagePreset.IsSelected = UsagePreset.UniqID = DirectCast(Me.SelectedSetup, ViewModelBase).UniqID
			Next
			Call Me._OnSetupChanged()
		End Sub

		''' <summary>
		''' The base hook only logs the label of the applied setup; overrides can react to the
		''' change.
		''' </summary>
		Protected Overridable Sub _OnSetupChanged()
			If Me.AppliedSetup IsNot Nothing Then
				log.Debug($"New Setup: {Me.AppliedSetup.Label}")
			Else
				log.Debug("No Setup selected")
			End If
		End Sub

		''' <summary>
		''' This is sealed so derived classes provide their views only through
		''' _MakeCustomerViewsAsync.
		''' </summary>
		Protected NotOverridable Overrides Function _MakeViewsAsync(source As ServiceModel.ServiceObject) As Task(Of IEnumerable(Of TViewModel))
			Return Me._MakeCustomerViewsAsync(source)
		End Function

		Protected MustOverride Function _MakeCustomerViewsAsync(source As ServiceModel.ServiceObject) As Task(Of IEnumerable(Of TViewModel))

		Protected Overrides Function _GetExpression() As Syrenia.Expressions.RootExpression
			' The descriptor's expression gets this library as its value provider before it is
			' returned; a Nothing result is passed through unchanged.
			Dim res = DirectCast(Me.FromDescriptor, ILibraryDescriptor).GetExpression()
			If res IsNot Nothing Then
				res.ValueProvider = Me
			End If

			Return res
		End Function

		Public ReadOnly Property AvailableAttachments As IEnumerable(Of ViewAttachment)
			Get
				Return WPFServiceLocator.TemplateAttachments.AttachmentList.Value
			End Get
		End Property

		Private _SourceDefinitions As IEnumerable(Of Definition.DefinitionObject)

		Public ReadOnly Property SourceDefinitions As IEnumerable(Of Definition.DefinitionObject)
			Get
				' The definitions are looked up once, from the root definition filtered by the
				' descriptor's object types, and then cached.
				If _SourceDefinitions Is Nothing Then
					Dim l = TryCast(Me.FromDescriptor, ILibraryDescriptor)
					_SourceDefinitions = TodoServiceLocator.ResourceProvider.RootDefinition(True).GetDefinitions(l.ObjectTypes)
				End If
				Return _SourceDefinitions
			End Get
		End Property

		Protected Overrides Function _GetDisplayIcon() As String
			Return "file-cabinet"
		End Function

		Protected Overrides Function _GetDisplayName() As Task(Of String)
			' The descriptor's label wins. Otherwise definition labels are joined, for example
			' "Task, Note".
			If Me.FromDescriptor IsNot Nothing Then
				Return Task.FromResult(Me.FromDescriptor.Label)
			End If
			Return Task.FromResult(
				String.Join(", ", Me.SourceDefinitions.Select(Function(Definition) Definition.Label)))
		End Function

		Private _MakeNewObjectCommand As RelayCommand(Of NewObjectMessage) = New RelayCommand(Of NewObjectMessage)(AddressOf MakeNewObjectExecute)

		''' <summary>
		''' Popups are closed first. A new object is then created for the message's target
		''' definition, switched to edit mode and shown.
		''' </summary>
		Private Async Sub MakeNewObjectExecute(obj As NewObjectMessage)
			WPFServiceLocator.CloseAllPopups()
			Dim o = Await WPFServiceLocator.MakeNewViewServiceObjectAsync(obj.TargetDefinition, Nothing).ConfigureAwait(False)
			o.DisplayMode = Common.Enumerations.DisplayModes.Edit
			Call WPFServiceLocator.CallIntoView(o)
		End Sub

		Public ReadOnly Property MakeNewObjectCommand As RelayCommand(Of NewObjectMessage)
			Get
				Return _MakeNewObjectCommand
			End Get
		End Property

		Private _IsChartAreaHidden As Boolean = True

		Public Property IsChartAreaHidden As Boolean
			Set(value As Boolean)
				MyBase.Set(Function() Me.IsChartAreaHidden, _IsChartAreaHidden, value)
			End Set
			Get
				Return _IsChartAreaHidden
			End Get
		End Property

		Private _SaveAllCommand As ICommand = New RelayCommand(AddressOf SaveAllExecute)

		Private Async Sub SaveAllExecute()
			' Holding Left Shift saves every selected item, whether changed or not, with no
			' prompt. Otherwise the user is asked only when something is changed, and all changed
			' objects are saved on Yes.
			If Keyboard.IsKeyDown(Key.LeftShift) Then
				' One set is shared across the whole batch and handed to every _SaveNow call.
				Dim avoid As New HashSet(Of String)

				For Each o In Me.SelectedItems
					Call _SaveNow(o, avoid)
				Next

			ElseIf Me.DirtyCount > 0 Then
				Dim rsp = Await Me.WaitForInteraction(MessageboxInteractor.YesNo("Änderungen speichern", "content-save", $"{Me.DirtyCount} geänderte Objekte werden gespeichert."))

				If rsp.Equals(InteractionChoices.InteractionChoice.Yes) Then
					SaveDirty()
				End If
			End If
		End Sub

		Public ReadOnly Property SaveAllCommand As ICommand
			Get
				Return _SaveAllCommand
			End Get
		End Property

		Public ReadOnly Property DirtyCount As Integer
			Get
				' The count is computed anew on each read by running _IsDirty over all objects.
				Return Me.Objects.Where(Function(obj) _IsDirty(obj)).Count
			End Get
		End Property

		Protected MustOverride Function _IsDirty(o As TViewModel) As Boolean

		Private Sub SaveDirty()
			Dim avoid As New HashSet(Of String)
			For Each o In Me.Objects
				If _IsDirty(o) Then
					Call _SaveNow(o, avoid)
				End If
			Next
		End Sub

		''' <summary>
		''' Each changed object's edits are rolled back through UndoChanges instead of being saved.
		''' </summary>
		Private Sub RevertDirty()
			Dim avoid As New HashSet(Of String)
			For Each o In Me.Objects
				If _IsDirty(o) Then
					Call o.UndoChanges()
				End If
			Next
		End Sub

		Protected MustOverride Sub _SaveNow(o As TViewModel, avoid As HashSet(Of String))

		Public Overrides Async Function CanCloseAsync() As Task(Of Boolean)
			' With no changes, closing is allowed at once. Yes saves and No reverts, and both then
			' allow closing. Cancel, or any other choice, keeps the view open.
			If Me.DirtyCount = 0 Then Return True

			Dim choice = Await Me.WaitForInteraction(MessageboxInteractor.YesNoCancel("Änderungen speichern", "content-save", $"{Me.DirtyCount} Objekte wurden geändert. Möchten Sie diese Änderungen speichern? Wenn Sie ""Nein"" wählen, werden die Änderungen rückgängig gemacht."))
			If choice.Equals(InteractionChoices.InteractionChoice.Yes) Then
					Me.SaveDirty()
					Return True
			ElseIf choice.Equals(InteractionChoices.InteractionChoice.No) Then
					Me.RevertDirty()
					Return True
			Else
					Return False
			End If
		End Function

	End Class


	Public Class ViewGroupDescription : Inherits DataGridGroupDescription
		''' <summary>
		''' Rows are grouped by the formatted text of an ObservableValueBase group name. Any other
		''' name, or an exception while formatting, yields "", so those rows fall into one shared
		''' empty group.
		''' </summary>
		Public Overrides Function GroupNameFromItem(item As Object, level As Integer, culture As Globalization.CultureInfo) As Object
			Dim res = MyBase.GroupNameFromItem(item, level, culture)
			Try
				If res IsNot Nothing AndAlso TypeOf res Is ObservableValueBase Then
					Return DirectCast(res, ObservableValueBase).FormattedValue
				End If
			Catch ex As Exception
			End Try
			Return ""
		End Function
	End Class

	''' <summary>
	''' Pairs an ID with a JSON object model.
	''' </summary>
	Public Class ScriptHostObject
		Public Property ID As String
		Public Property Model As Newtonsoft.Json.Linq.JObject

		Sub New(iD As String, model As Newtonsoft.Json.Linq.JObject)
			Me.ID = iD
			Me.Model = model
		End Sub
	End Class

End Namespace
