Imports pelnevio.Common
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.DBItemMessages
Imports pelnevio.Common.Utilities.FileTree
Imports pelnevio.todoService.DBAccess


Public Class TodoBackendProvider
    Inherits UriTreeProviderBase

    Private ReadOnly Schemes As IEnumerable(Of TodoBackendFolderInfo) =
            From t In
                 {ProjectHeader.ClassDescriptionProperties,
                  ProjectDefinition.ClassDescriptionProperties,
                  ProjectAccessPoint.ClassDescriptionProperties,
                  FrameworkUser.ClassDescriptionProperties,
                  ProjectResources.ClassDescriptionProperties,
                  CustomSettings.ClassDescriptionProperties}
             Select New TodoBackendFolderInfo(t)

    Public Overloads Sub RefreshProject(projectID As String)
        For Each scheme In Schemes.Select(Function(TBFI) TBFI.SchemeName)
            RaiseUriChanged(New Uri($"{scheme}://todo/{projectID}"))
        Next
    End Sub

    ''' <summary>
    ''' Refreshes only the one category folder whose scheme is given, using the same URI form as the
    ''' overload above.
    ''' </summary>
    Public Overloads Sub RefreshProject(projectID As String, scheme As String)
        RaiseUriChanged(New Uri($"{scheme}://todo/{projectID}"))
    End Sub

    Public Sub New()
        MyBase.New
        ' Assigns the shared default MVVM Light messenger to the inherited Messenger property.
        Messenger = GalaSoft.MvvmLight.Messaging.Messenger.Default
    End Sub

    Private Function SchemeLookup(scheme As String) As TodoBackendFolderInfo
        ' Throws InvalidOperationException if no category has this scheme name.
        Return Schemes.First(Function(s) s.SchemeName = scheme)
    End Function

    Private Function GetParentIdFromUri(parentUri As Uri) As String
        Return parentUri.Segments.Last()
    End Function

    Public Overrides Function _MoveUriAsync(sourceUri As Uri, targetUri As Uri) As Task(Of Boolean)
        Throw New NotImplementedException()
    End Function

    Public Overrides Function _InsertFilesAsync(pathlist As IEnumerable(Of String), uri As Uri) As Task(Of Integer)
        Throw New NotImplementedException()
    End Function

    Public Overrides Function RenameNodeAsync(uri As Uri, newName As String) As Task(Of String)
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Defers loading until a value is requested. At that point it builds the database document
    ''' from its DocumentInfo, then wraps the document's object in a view model.
    ''' </summary>
    Private Class ObservablePayload
        Inherits todoService.Common.ObservableValueBase(Of todoService.Common.ViewModel.ViewModelBase)

        Private _DocumentInfo As DocumentInfo

        Public Sub New(documentInfo As DocumentInfo)
            MyBase.New(True)
            _DocumentInfo = documentInfo
        End Sub

        Protected Overrides Async Function _GetValueAsync() As Task(Of Result(Of todoService.Common.ViewModel.ViewModelBase))
            Dim InternalValue As InternalDBDocument

            InternalValue = Await InternalDBDocument.Factory.Default.CreateAsync(_DocumentInfo)

            Dim Temp = Await todoService.Common.TodoServiceLocator.ViewModelFactory.CreateNewAsync(InternalValue.WrappedObject)

            Return Result.FromValue(Temp)
        End Function
    End Class

    ''' <summary>
    ''' For a document URI the last segment is the document ID, so that document is deleted. Only
    ''' the store's success flag is returned.
    ''' </summary>
    Public Overrides Async Function _DeleteUriAsync(targetUri As Uri) As Task(Of Boolean)
        Dim ParentID = GetParentIdFromUri(targetUri)

        Dim result = Await todoService.Common.TodoServiceLocator.ServiceDB.DeleteAsync(ParentID)

        Return result.Success
    End Function

    ''' <summary>
    ''' A project folder lists its project documents followed by one folder for each of the other
    ''' five categories. Any other scheme lists just that category's documents.
    ''' </summary>
    Public Overrides Async Function GetContentAsync(parentUri As Uri) As Task(Of IEnumerable(Of UriInfo))
        Dim ParentID = GetParentIdFromUri(parentUri)

        If parentUri.Scheme = "project" Then
            Dim Tmp As New List(Of UriInfo)

            ' The project category's own documents come first, listed directly.
            Tmp.AddRange(Await LoadAllItems(ParentID, "project"))

            ' Project is skipped here because its items were added above; every other category
            ' gets one folder.
            For Each scheme In Schemes.Where(Function(s) s.SchemeName <> "project")
                Tmp.Add(
                    UriInfo.Folder(
                        New Uri($"{scheme.SchemeName}://todo/{ParentID}"),
                        scheme.GetInstance(ParentID)))
            Next

            Return Tmp
        Else
            Return Await LoadAllItems(ParentID, parentUri.Scheme)
        End If
    End Function

    Private Async Function LoadAllItems(projectID As String, scheme As String) As Task(Of IEnumerable(Of UriInfo))
        ' Documents are matched by parent project and by the full type name of the category's
        ' source type. An unknown scheme throws in SchemeLookup before any query runs.
        Dim DocDefID = SchemeLookup(scheme).Description.SourceType.FullName

        ' The project ID is escaped because it is embedded inside a quoted literal of the query.
        Dim Temp = Await todoService.Common.TodoServiceLocator.ServiceDB.LoadAllWhereAsync($"(c._DAT.ParentID = '{EscapeQueryValue(projectID)}') AND (c._INF.DefinitionID = '{DocDefID}')")

        ' Project documents are folders so they can be browsed into; other categories list plain
        ' files.
        If scheme = "project" Then
            ' Document URIs put the project ID in the host position, so GetParentIdFromUri returns
            ' the document ID for them.
            Return Temp.Select(Function(Item) UriInfo.Folder(New Uri($"{scheme}://{projectID}/{Item.CurrentID.DocumentID}"), New ObservablePayload(Item)))
        End If

        Return Temp.Select(Function(Item) UriInfo.File(New Uri($"{scheme}://{projectID}/{Item.CurrentID.DocumentID}"), New ObservablePayload(Item)))
    End Function

    ''' <summary>
    ''' A null value passes through unchanged. For example, a'b\c becomes a\'b\\c.
    ''' </summary>
    Private Shared Function EscapeQueryValue(value As String) As String
        If value Is Nothing Then Return value
        ' Backslashes must be doubled before quotes are escaped, or the backslash added before
        ' each quote would be doubled too.
        Return value.Replace("\", "\\").Replace("'", "\'")
    End Function
End Class
