Imports System.Xml.Serialization
Imports Newtonsoft.Json.Linq
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.ViewModel
Imports pelnevio.todoService.ViewModel.ViewModelDescriptorBase
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.Common

Namespace ViewModel
    Public Class ObjectImporter
        Inherits pelnevio.Common.WPFControls.ConfirmableViewModelBase(Of ImportModel)
        Private Shared ReadOnly log As New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger)


        ''' <summary>
        ''' Created on first access and then kept, so the file name set by ChooseLocalFileExecute
        ''' and the DataResult read by Convert belong to the same CSVImporter instance.
        ''' </summary>
        Private _Importer As pelnevio.todoService.Common.Import.CSVImporter
        Public ReadOnly Property Importer As pelnevio.todoService.Common.Import.CSVImporter
            Get
                If _Importer Is Nothing Then _Importer = New pelnevio.todoService.Common.Import.CSVImporter
                Return _Importer
            End Get
        End Property


        Private _TargetDefinition As Definition.DefinitionObject
        Public ReadOnly Property TargetDefinition As Definition.DefinitionObject
            Get
                If _TargetDefinition Is Nothing Then
                    Try
                        ' The result is cached only when the lookup succeeds; a failed lookup is
                        ' logged and leaves Nothing, so the next access tries again.
                        _TargetDefinition = CType(CType(TodoServiceLocator.ModelProvider.Definition, Definition.DefinitionWithItems).GetDefinitionByID(Target.TargetType), Definition.DefinitionObject)
                    Catch ex As Exception
                        log.Error(ex, "Error while looking up the target definition", Nothing)
                    End Try

                End If
                Return _TargetDefinition
            End Get
        End Property

        Private ReadOnly _ChooseLocalFileCommand As New GalaSoft.MvvmLight.Command.RelayCommand(AddressOf ChooseLocalFileExecute)
        Public ReadOnly Property ChooseLocalFileCommand As GalaSoft.MvvmLight.Command.RelayCommand
            Get
                Return _ChooseLocalFileCommand
            End Get
        End Property
        ''' <summary>
        ''' A cancelled dialog returns False or Nothing, and both skip the assignment, so the
        ''' previous file name stays.
        ''' </summary>
        Private Sub ChooseLocalFileExecute()
            Dim openFileDialog As New Microsoft.Win32.OpenFileDialog()
            If openFileDialog.ShowDialog() Then
                Importer.Filename = openFileDialog.FileName
            End If
        End Sub

        Private ReadOnly _ImportObjectsCommand As New GalaSoft.MvvmLight.Command.RelayCommand(AddressOf ImportExecute)
        Public ReadOnly Property ImportObjectsCommand As GalaSoft.MvvmLight.Command.RelayCommand
            Get
                Return _ImportObjectsCommand
            End Get
        End Property


        Private ReadOnly _ConvertToObjectsCommand As New GalaSoft.MvvmLight.Command.RelayCommand(AddressOf ConvertExecute)
        Public ReadOnly Property ConvertToObjectsCommand As GalaSoft.MvvmLight.Command.RelayCommand
            Get
                Return _ConvertToObjectsCommand
            End Get
        End Property

        ''' <summary>
        ''' Turns True once ConvertExecute has stored a result, even an empty list. A conversion
        ''' that throws leaves the earlier value in place.
        ''' </summary>
        Public ReadOnly Property HasData As Boolean
            Get
                Return ConvertedItems IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' IsBusy has no setter, so this writes the field and raises the change itself. Call it
        ''' with no argument to enter the busy state and with False to leave it.
        ''' </summary>
        Private Sub Busy(Optional isBusy As Boolean = True)
            _IsBusy = isBusy
            RaisePropertyChanged("IsBusy")

        End Sub

        Private Function Convert() As IEnumerable(Of ViewServiceObject)
            Dim resDict As New Dictionary(Of String, pelnevio.Common.Utilities.DataModel.TodoObjectModel)
            ' With an empty IDKey, which is the Descriptor default, each row gets a fresh GUID and
            ' no rows are merged. Otherwise rows with the same value in that column fill one
            ' object.
            Dim idKey = DirectCast(Me.FromDescriptor, Descriptor).IDKey

            For Each row As DataRow In Importer.DataResult.Rows
                ' A new register is made for each row. All columns of one row that share a head,
                ' such as "a.x" and "a.y", therefore go into one new sub-object. A later row with
                ' the same ID adds its own sub-objects.
                Dim itemRegister As New Dictionary(Of String, String)
                Dim headtail As pelnevio.Common.Utilities.ServicePathHelperBase.HeadAndTail = Nothing
                Dim id As String
                If idKey <> "" Then
                    id = row(idKey).ToString
                Else
                    id = Guid.NewGuid.ToString
                End If

                ' For a repeated ID, top-level fields keep the first row's values because setVal
                ' stays False. Dotted paths are still written, since they target the sub-object
                ' just added for this row.
                Dim alreadyImported = False
                If Not resDict.ContainsKey(id) Then
                    resDict(id) = New pelnevio.Common.Utilities.DataModel.TodoObjectModel
                Else
                    alreadyImported = True
                End If
                Dim item = resDict(id)
                For Each col As DataColumn In Importer.DataResult.Columns
                    Dim s = row(col)
                    ' Empty cells are skipped, so they neither set nor clear a value.
                    If pelnevio.Common.Utilities.StringHelper.IsNullOrEmpty(row(col)) Then Continue For

                    Dim path = col.ColumnName
                    Dim setVal = Not alreadyImported
                    ' A column is used only when its name equals a field's DirectPath. The
                    ' "Dokubogen.vermittlung" column is also accepted without a field definition,
                    ' and all other columns are ignored.
                    Dim fieldDef = TargetDefinition.TryFindDefinition(Of todoService.Definition.DefinitionFieldBase)(Function(f) f.DirectPath = path)

                    If fieldDef IsNot Nothing OrElse path = "Dokubogen.vermittlung" Then
                        Dim pathTranslated = path
                        If path.Contains(".") Then
                            headtail = TodoServiceLocator.PathHelper.GetFirstNode(path)
                            pathTranslated = GetSubObjectPath(itemRegister, headtail, item)
                            setVal = True
                        End If

                        ' A failure on one cell is logged as a warning and skipped, and the
                        ' remaining columns and rows still run.
                        Try
                            If setVal Then
                                ' This cell is rewritten by HackVal into JSON array text and
                                ' checked by JArray.Parse. SubObjectsFromJson then adds it under
                                ' the translated path instead of converting it through a field
                                ' definition.
                                If path = "Dokubogen.vermittlung" Then
                                    item.SubObjectsFromJson(pathTranslated,
                                                            JArray.Parse(HackVal(s.ToString)).ToString)
                                Else
                                    Dim val = fieldDef.ConvertValue(s)
                                    item.SetValue(Of Object)(pathTranslated, val)
                                End If

                            End If
                        Catch ex As Exception
                            log.Warn(ex, "Error while setting Value", Nothing)
                        End Try

                    End If
                Next
            Next
            ' The query is deferred, so ViewServiceObjects are built when the caller enumerates
            ' it, on the thread doing the enumerating.
            Return (From Data In resDict.Values Select New ViewServiceObject(TodoServiceLocator.ModelProvider.CreateServiceObjectNew(TargetDefinition, Data.GetJObject(Nothing)), WPFServiceLocator.ViewWorkspace.WorkspaceContext, Nothing))

        End Function

        ''' <summary>
        ''' Builds JSON array text from a comma-separated list of pairs split at ":". Each pair
        ''' becomes one object with a new GUID as _objectid and the two parts as the _v of
        ''' vermittlung_an and vermittlung_status. Example: "12:3,14:1" gives two objects, the first
        ''' with _v 12 and _v 3. The parts are inserted unquoted, so JArray.Parse accepts them only
        ''' if they are already valid JSON values.
        ''' </summary>
        Private Function HackVal(input As String) As String
            Dim s = input.ToString.SplitAndTrim(",", False)
            Dim res As New List(Of String)
            For Each ss In s
                Dim p = ss.SplitAndTrim(":", False)
                Dim id As String = Guid.NewGuid.ToString
                Dim objectRef As String = p(0)
                Dim objectstatusId As String = p(1)
                res.Add(String.Format("{{ ""_objectid"":  ""{0} "", ""vermittlung_an"": {{ ""_v"": {1}, ""_c"": null}},  ""vermittlung_status"": {{  ""_v"": {2},  ""_c"": null }} }}", id, objectRef, objectstatusId))
            Next
            Return "[" + Join(res.ToArray, ",") + "]"

        End Function

        ''' <summary>
        ''' On first use of a head within a row, adds the sub-object and stores AddSubObject's
        ''' result in the register. Example: head "a", tail "b" and a stored value of 0 give
        ''' "a[0].b".
        ''' </summary>
        Private Function GetSubObjectPath(register As Dictionary(Of String, String), sourcePath As pelnevio.Common.Utilities.ServicePathHelperBase.HeadAndTail, targetModel As pelnevio.Common.Utilities.DataModel.TodoObjectModel) As String
            If Not register.ContainsKey(sourcePath.Head) Then
                register(sourcePath.Head) = targetModel.AddSubObject(sourcePath.Head, Nothing)
            End If
            Return String.Format("{0}[{1}].{2}", sourcePath.Head, register(sourcePath.Head), sourcePath.Tail)

        End Function

        ''' <summary>
        ''' XML-serialized settings for the importer. TargetType is passed into the model by
        ''' _GetModel, and IDKey picks the column Convert groups rows by. The constructor sets empty
        ''' strings, which Convert reads as "no grouping".
        ''' </summary>
        <XmlType("Importer")>
        Public Class Descriptor
            Inherits ViewModelDescriptorBase

            Public Sub New()
                MyBase.New(GetType(ObjectImporter))
                IDKey = ""
                UniqSubObjectID = ""

            End Sub

            <XmlAttribute>
            Public Property TargetType As String

            <XmlAttribute>
            Public Property IDKey As String


            <XmlAttribute>
            Public Property UniqSubObjectID As String

            Protected Overrides Function _GetModel(context As WorkspaceContext) As Object
                Return New ImportModel With {
                    .TargetType = TargetType
                }

            End Function

        End Class


        Private _CurrentIndex As Integer
        Private _ConvertedItems As IEnumerable(Of ViewServiceObject)
        Public ReadOnly Property ConvertedItems As IEnumerable(Of ViewServiceObject)
            Get
                Return _ConvertedItems
            End Get
        End Property
        Private _IsBusy As Boolean
        Public ReadOnly Property IsBusy As Boolean
            Get
                Return _IsBusy
            End Get

        End Property

        Public Sub New(modelObject As ImportModel, displayContext As WorkspaceContext, desc As ViewModelDescriptorBase)
            MyBase.New(modelObject, displayContext, desc)
            CurrentIndex = 0
            _IsBusy = False
        End Sub

        Public Property CurrentIndex As Integer
            Get
                Return _CurrentIndex
            End Get
            Set(value As Integer)
                _CurrentIndex = value
            End Set
        End Property


        ''' <summary>
        ''' The awaits resume on the calling context, so the status message after each save is
        ''' posted there with the running count. Watching is turned back on in Finally even when a
        ''' save throws. After an error the final message reports how many objects were saved before
        ''' the failure.
        ''' </summary>
        Private Async Sub ImportExecute()

            If Not HasData Then Return

            Dim x = MsgBox("Möchten Sie alle Objekte importieren?", MsgBoxStyle.YesNo, "Import")

            If x <> MsgBoxResult.Yes Then Return

            Dim c As Integer = 0


            Try
                TodoServiceLocator.CustomerDB.DatabaseWatcher.WatchingSuspended = True

                Busy()
                ' ConvertedItems is the list made in ConvertExecute, so saving does not rebuild
                ' the objects.
                For Each itm In ConvertedItems
                    log.Debug("Saving object {0}: {1}", Function() {itm.ID, itm.DisplayName.Value})


                    Await TodoServiceLocator.CustomerDB.SaveAsync(itm.Target, pelnevio.Common.Utilities.Json.DocumentStati.Current)
                    c += 1
                    Await Task.Delay(30)
                    WPFServiceLocator.NotifyUser(c.ToString & " Items importiert", "_MainStatusBar")

                Next

            Catch ex As Exception
                log.Error(ex, "Fehler beim Speichern der importierten Objekte", Nothing)
                MsgBox(ex.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "Import")
            Finally
                TodoServiceLocator.CustomerDB.DatabaseWatcher.WatchingSuspended = False
            End Try


            Busy(False)
            MsgBox(String.Format("{0} Objekte importiert", c), MsgBoxStyle.OkOnly, "Fertig")

        End Sub

        ''' <summary>
        ''' Does nothing until a target definition resolves and the importer has a DataResult.
        ''' </summary>
        Private Async Sub ConvertExecute()
            If TargetDefinition Is Nothing OrElse Importer.DataResult Is Nothing Then Return
            Busy()
            RaisePropertyChanged("HasData")
            ' CurrentIndex starts at 0 from the constructor and is set to 1 here, before the
            ' conversion starts.
            _CurrentIndex = 1
            RaisePropertyChanged("CurrentIndex")
            Try
                ' Only the row loop runs on the thread pool. ToList runs after the await, back on
                ' the calling context, so the ViewServiceObjects are created there and stored as a
                ' fixed list.
                _ConvertedItems = (Await Task.Run(AddressOf Convert)).ToList()
            Catch ex As Exception
                log.Error(ex, "Fehler beim Importieren der CSV Datei", Nothing)
            End Try
            RaisePropertyChanged("ConvertedItems")

            RaisePropertyChanged("HasData")

            Busy(False)



        End Sub

    End Class
End Namespace
