' View model for the list of sub-objects stored under one path of a root object. Children are
' built from the root model's sub-object IDs, optionally re-sorted by a KeepSorted rule, and
' changed through GetNewSubObject and RemoveSubObject, which update both the model and Children
' and raise Count. Commands open a table view or mail and Word generators over the referenced
' objects, or export chosen fields to an Excel workbook. Pasting a copied sub-object creates a new
' child with a fresh object ID.
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GalaSoft.MvvmLight.CommandWpf
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.Enumerations
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.Enumerations
Imports pelnevio.todoService.ViewModel
Imports Newtonsoft.Json.Linq

Namespace ViewModel
Public Class ViewServiceSubObjects
    Inherits ViewServiceModelBase(Of DefinitionSubObject)
    Implements IPasteTarget
    ''' <summary>
    ''' Nothing when no export resource names are set; otherwise each comma-separated name is looked
    ''' up in the behavior dictionaries, so "A, B" yields two export definitions in that order.
    ''' </summary>
    Public ReadOnly Property ExportCommands As IEnumerable(Of pelnevio.todoService.ExportDefinition)
        Get
            If Me.Definition.ExportResourceNames = "" Then
                Return Nothing
            Else
                Return Me.Definition.ExportResourceNames.SplitAndTrim(",", False).Select(Function(ResourceName) Behaviors.BehaviorBase.Dictionaries.GetItem(Of pelnevio.todoService.ExportDefinition)(ResourceName))
            End If
        End Get
    End Property
    Public ReadOnly Property ExportToExcelCommand As ICommand = New RelayCommand(Of pelnevio.todoService.ExportDefinition)(AddressOf Export, False)

    Private Shared log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)
    Public Sub New(displayContext As WorkspaceContext, definition As DefinitionSubObject, root As ViewServiceObject)
        MyBase.New(displayContext, definition, root, Nothing)
        _PresentationMode = ItemContainerPresentationModes.Summary
    End Sub

    Private Sub ExportFromResource(obj As String)
        Dim d As pelnevio.todoService.ExportDefinition
        d = Behaviors.BehaviorBase.Dictionaries.GetItem(Of pelnevio.todoService.ExportDefinition)(obj)
        Me.Export(d)
    End Sub

    Public ReadOnly Property SpawnEmailGenerator As ICommand = New RelayCommand(AddressOf SpawnMailGeneratorExecute, False)
    Public ReadOnly Property SpawnWordGenerator As ICommand = New RelayCommand(AddressOf SpawnWordGeneratorExecute, False)
    Public ReadOnly Property SpawnTableView As ICommand = New RelayCommand(AddressOf SpawnTableViewExecute, False)
    ''' <summary>
    ''' The first child's main reference property decides which object types the table lists; with
    ''' no children First throws, and like any other failure this is logged and reported to the user
    ''' as a toast.
    ''' </summary>
    Private Sub SpawnTableViewExecute()
        Try
            Dim reference = DirectCast(Children.First, ViewServiceSubObject).MainRefProperty
            Dim desc As ViewModelDescriptorBase = New ViewSubObjectLibrary.Descriptor With {.ObjectTypes = DirectCast(reference.Definition, DefinitionObjectReference).Selection.Allow, .Paths = "*", .Label = "Hier eine Tabelle"}
            WPFServiceLocator.CallIntoView(New ViewReferenceFieldLibrary(GetSubjects, WPFServiceLocator.ViewWorkspace.WorkspaceContext, desc))
        Catch ex As Exception
            log.Error(ex, "beim Spawnen der Tabellenansicht", Nothing)
            WPFServiceLocator.NotifyUser("Fehler beim öffnen der Tabellenansicht", "_ToastNotification")
        End Try

    End Sub

    ''' <summary>
    ''' Both generators refuse to open, showing a toast instead, while the definition has no main
    ''' reference item path.
    ''' </summary>
    Public ReadOnly Property IsGeneratorConfigured As Boolean
        Get
            Return Definition.MainReferenceItemPath <> ""
        End Get
    End Property
    ''' <summary>
    ''' Collects each child's first main-reference object, sorted by display name; a child whose
    ''' lookup throws is logged and left out. Callers invoke it when opening a view, so the list is
    ''' a snapshot taken at that moment.
    ''' </summary>
    Private Function GetSubjects() As IEnumerable(Of ViewServiceObject)
        Dim subjects As New List(Of ViewServiceObject)
        For Each child As ViewServiceSubObject In Children
            Try
                subjects.Add(child.FirstMainRefObject)
            Catch ex As Exception
                log.Warn(ex, "While collecting Objects", Nothing)
            End Try
        Next
        subjects.Sort(Function(a, b) a.DisplayName.CompareTo(b.DisplayName))
        Return subjects
    End Function

    Private Sub SpawnMailGeneratorExecute()

        If IsGeneratorConfigured Then
            Dim theGenerator = New ViewMultiMailGenerator(GetSubjects, RootObject)
            theGenerator.UserCanChooseTemplate = True
            WPFServiceLocator.CallIntoView(theGenerator)
        Else
            WPFServiceLocator.NotifyUser("Emailgenerator nicht konfiguriert", "_ToastNotification")
        End If

    End Sub

    Private Sub SpawnWordGeneratorExecute()
        If IsGeneratorConfigured Then
            Dim theGenerator = New WordTemplateCreator(GetSubjects, RootObject)
            theGenerator.UserCanChooseTemplate = True
            WPFServiceLocator.CallIntoView(theGenerator)
        Else
            WPFServiceLocator.NotifyUser("Dokumentengenerator nicht konfiguriert", "_ToastNotification")
        End If

    End Sub

    ''' <summary>
    ''' The file name comes from the definition's FileName script rendered against the root object;
    ''' an empty chosen path means cancelled and nothing is written. Row 1 holds the item labels,
    ''' then each child fills one row from row 2 on, one column per item: two items and three
    ''' children fill A1:B4.
    ''' </summary>
    Public Sub Export(description As pelnevio.todoService.ExportDefinition)
        Dim fileName = Me.RootObject.RenderTextScript(description.FileName, Nothing)
        Dim exportFile = FileEncryption.ChooseFileToSave("Excel Arbeitsmappe|*.xlsx", "Datei zum Export wählen", fileName)
        If exportFile <> "" Then
            Using workBook As New ClosedXML.Excel.XLWorkbook
                Dim sheet = workBook.Worksheets.Add(description.SheetName)
                Dim colNumber, rowNumber As Integer : colNumber = 0 : rowNumber = 1
                'write the Headline
                For Each entry In description.Items
                    colNumber += 1
                    sheet.Cell(1, colNumber).Value = entry.Label
                Next
                For Each child As ViewServiceSubObject In Children
                    colNumber = 0
                    rowNumber += 1
                    For Each entry In description.Items
                        colNumber += 1
                        sheet.Cell(rowNumber, colNumber).Value = child.PropertyValue(entry.Path).Value
                    Next
                Next
                workBook.SaveAs(exportFile)
            End Using
            FileHelper.TryOpen(IO.Path.GetDirectoryName(exportFile))
        End If

    End Sub

    Protected Overrides Function _GetDisplayStyle() As SubObjectDisplayStyles
        Return Me.Definition.DefaultDisplayStyle
    End Function
    ''' <summary>
    ''' Index is zero-based over a fresh copy of Children taken on each call; an out-of-range index
    ''' or a child of another type returns Nothing.
    ''' </summary>
    Default Public ReadOnly Property Item(index As Integer) As ViewServiceSubObject
        Get
            Try
                Return CType(Children.ToList()(index), ViewServiceSubObject)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public Function [Get](id As String) As ViewServiceSubObject
        Try
            Return CType((Children.First(Function(o) o.ID = id)), ViewServiceSubObject)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public ReadOnly Property Count As Integer
        Get
            Return Children.Count
        End Get
    End Property

    ''' <summary>
    ''' One view per sub-object ID under this path. Select is deferred, so the shared counter hands
    ''' out indices only as the sequence is enumerated, in the model's order.
    ''' </summary>
    Protected Overrides Function _GetChildren() As IEnumerable(Of Common.ViewModel.ViewModelBase)
        Dim counter As New IntCounter(1, 1)
        Return RootObject.Model.SubObjects(Me.Path).Select(Function(Id) New ViewServiceSubObject(Me.WorkspaceContext, Me.Definition, Id, Me.RootObject, counter.GetNext, FromDescriptor, False))
    End Function

    Protected Overrides Function _AfterGetChildren(children As IEnumerable(Of Common.ViewModel.ViewModelBase)) As IEnumerable(Of Common.ViewModel.ViewModelBase)
        If Me.Definition.KeepSorted = "" Then
            Return MyBase._AfterGetChildren(children)
        End If
        Try
            ' KeepSorted is a property path plus one direction character: "Name+" sorts by Name
            ' ascending, any other last character such as "Name-" sorts descending by swapping the
            ' lambda's parameter names. Indices are then renumbered in the new order.
            Dim sortPath = Me.Definition.KeepSorted.Substring(0, Me.Definition.KeepSorted.Length - 1)
            Dim comparer As Comparison(Of ViewServiceSubObject)
            If Me.Definition.KeepSorted(Me.Definition.KeepSorted.Length - 1) = "+" Then
                comparer = Function(a, b) a.PropertyValue(sortPath).CompareTo(b.PropertyValue(sortPath))
            Else
                comparer = Function(b, a) a.PropertyValue(sortPath).CompareTo(b.PropertyValue(sortPath))
            End If

            Dim l2 = children.Cast(Of ViewServiceSubObject).ToList
            l2.Sort(comparer)

            Dim counter As New IntCounter(1, 1)
            For Each entry In l2
                entry._Index = counter.GetNext
            Next

            Return l2
        Catch ex As Exception
            ' On any failure, such as values that cannot be compared, the unsorted base result is
            ' returned.
            log.Error(ex, "Error on reordering SubObjects", Nothing)
            Return MyBase._AfterGetChildren(children)
        End Try

    End Function
    Public ReadOnly Property AddSubObjectCommand As ICommand = New RelayCommand(AddressOf GetNewSubObject, False)
    ''' <summary>
    ''' Removes the data from the root model first, then the view, and raises Count so bound
    ''' displays refresh.
    ''' </summary>
    Friend Sub RemoveSubObject(viewServiceSubObject As ViewServiceSubObject)
        Me.RootObject.Model.RemoveSubObject(viewServiceSubObject.Path)
        Me.Children.Remove(viewServiceSubObject)
        RaisePropertyChanged(Function() Count)
    End Sub
    Public Function GetNewSubObject(Optional scaffold As JObject = Nothing) As ViewServiceSubObject
        ' A supplied scaffold, as from a paste, gets a new GUID as _objectid so the copy does not
        ' share the source's ID; the old key is removed first because JObject.Add throws on an
        ' existing key, and errors here are ignored.
        If scaffold Is Nothing Then
            scaffold = Definition.GetEmptyDataScaffold
        Else
            Try
                scaffold.Remove("_objectid")
                scaffold.Add("_objectid", Newtonsoft.Json.Linq.JToken.FromObject(Guid.NewGuid.ToString))
            Catch ex As Exception

            End Try
        End If

        ' The new child is numbered Count + 1, after all current children, and opens in edit mode.
        Dim theChildView = New ViewServiceSubObject(Me.WorkspaceContext, Definition, Me.RootObject.AddSubObject(Path, scaffold), Me.RootObject, Count + 1, Me.FromDescriptor, True)
        theChildView.DisplayMode = Common.Enumerations.DisplayModes.Edit
        Me.AddChild(theChildView)
        RaisePropertyChanged(Function() Count)
        Return theChildView
    End Function

    ''' <summary>
    ''' Sub-objects only take part in deep searches; the whole list scores 1 if any child scores
    ''' above 0, else 0.
    ''' </summary>
    Protected Overrides Function Match(pattern As pelnevio.Common.Utilities.SearchPattern) As Double
        If pattern.SearchOptions.DeepSearch = False Then Return 0
        For Each child In Children
            If child.Matches(pattern) > 0 Then
                Return 1
            End If
        Next
        Return 0
    End Function


    ''' <summary>
    ''' Emits a single definition element that nests the XML of every child.
    ''' </summary>
    Protected Overrides Function _GetXElements(options As XMLExportOptions) As IEnumerable(Of XElement)
        Dim definitionElement = GetDefinitionXElement()
        definitionElement.Add(Children.Select(Function(child) child.GetXElements(options)))
        Return {definitionElement}
    End Function

    Public Function AcceptContent(content As Common.ClipboardContent) As Boolean Implements IPasteTarget.AcceptContent
        Try
            ' Content of any other clipboard type fails the cast and is refused; sub-object
            ' content decides through its own Match against this list.
            Return CType(content, ViewServiceSubObject.MyClipboardContent).Match(Me)
        Catch ex As Exception

            Return False
        End Try

    End Function

    Public Function SetContent(content As Common.ClipboardContent) As Boolean Implements IPasteTarget.SetContent
        ' The clipboard content becomes the scaffold of a new sub-object; the paste is always
        ' reported as successful.
        GetNewSubObject(content.Content)
        Return True

    End Function


End Class
End Namespace
