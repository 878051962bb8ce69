' Looks up project headers, resource packages, users, access points and user settings in a Cosmos
' DB collection, and uploads documents to a named collection. Each lookup builds an SQL filter
' string and passes every caller-supplied value through EscapeQueryValue first. The filters go to
' the base class's LoadWhereAsync, LoadAsync and LoadIdsWhereAsync helpers or straight to the
' shared _AccessProvider. Results are either deserialized from DocumentInfo.Data or unwrapped from
' an InternalDBDocument made by the default factory. GetUserAccessInfoAsync chains the recursive
' sub-project walk with per-project access point lookups.
Imports System.Net
Imports System.Runtime.CompilerServices
Imports GalaSoft.MvvmLight.Messaging
Imports Microsoft.Azure.Documents
Imports pelnevio.Common.DBAccess
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.DBItemMessages
Imports pelnevio.todoService.Syrenia

Public Class ServiceDB
    Inherits CosmosDBBase

#Region "Members"
    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)
#End Region

#Region "Construction and Destruction"
    ''' <summary>
    ''' Declares no members of its own, so it carries exactly the settings of CosmosDBConfigBase.
    ''' </summary>
    Public Class Config
        Inherits CosmosDBConfigBase
    End Class

    Public Sub New(config As Config,
                   localCache As IOfflineCache(Of String),
                   messenger As IMessenger
                  )
        ' Every instance passes the fixed name "service.data" to the base class, along with the
        ' cache and messenger given here.
        MyBase.New(config, "service.data", localCache, messenger)
        log.Debug("Created ServiceDB")
    End Sub

#End Region

#Region "Public Methods"

    Public Async Function LoadProjectByOrderNumber(projectOderNumber As String) As Task(Of ProjectHeader)
        ' The value sits inside single quotes, so escaping keeps an order number such as O'Neil as
        ' one literal (O\'Neil) instead of ending the string early.
        Dim whereClause As String = $"c._DAT.OrderNumber = '{EscapeQueryValue(projectOderNumber)}'"
        Dim factory As DBItemFactory(Of InternalDBDocument) = InternalDBDocument.Factory.Default
        Return (Await Me.LoadWhereAsync(Of InternalDBDocument)(whereClause, factory)).WrappedObject
    End Function

    Public Async Function LoadProjectByName(projectName As String) As Task(Of ProjectHeader)
        Dim whereClause As String = $"c._DAT.ProjectName = '{EscapeQueryValue(projectName)}'"
        Dim factory As DBItemFactory(Of InternalDBDocument) = InternalDBDocument.Factory.Default
        Return (Await Me.LoadWhereAsync(Of InternalDBDocument)(whereClause, factory)).WrappedObject
    End Function

    Public Async Function LoadProjectByID(projectID As String) As Task(Of ProjectHeader)
        ' Matches the DocumentID stored under _INF, not the database id field.
        Dim whereClause As String = $"c._INF.DocumentID = '{EscapeQueryValue(projectID)}'"
        Dim factory As DBItemFactory(Of InternalDBDocument) = InternalDBDocument.Factory.Default
        Return (Await Me.LoadWhereAsync(Of InternalDBDocument)(whereClause, factory)).WrappedObject

    End Function

    ''' <summary>
    ''' With the default of 0, only packages whose DeploymentStage is 0 or lower are candidates.
    ''' Only documents with DocumentStatus 1 and the ProjectResources definition are searched.
    ''' </summary>
    Async Function GetLatestResourcePackageAsync(projectID As String, Optional maxDevelopmentStage As Enumerations.DeploymentStages = 0) As Task(Of ProjectResources)
        Try
            Dim query As String = $"SELECT c.id as DatabaseID, c._INF.DocumentID,c._DAT.Definition.StringVersion FROM c WHERE (c._INF.DocumentStatus=1) AND (c._INF.DefinitionID=""pelnevio.todoService.ProjectResources"") AND (c._INF.ProjectID = ""{EscapeQueryValue(projectID)}"") AND (c._DAT.DeploymentStage <= {CInt(maxDevelopmentStage)}) "
            log.Debug($"Maximal Deployment Status: {CInt(maxDevelopmentStage)}")
            ' Fetches only the three projected fields per package, so versions are compared before
            ' any full document is loaded.
            Dim idList As List(Of ProjectResourceIdentity) = Await _AccessProvider.ListValues(Of ProjectResourceIdentity)(New StringQuery(query), _CollectionName, True)
            log.Debug("Found {0} Packages", Function() New Object() {idList.Count})
            If idList.Count > 0 Then
                Dim dbid As String = ""
                ' Versions are compared as the check-in writes them (SemVersion), so 1.10.0 ranks
                ' above 1.9.0 where a string compare would not, and 1.1.0-beta below 1.1.0. The
                ' strict "<" keeps the first package found when versions tie.
                Dim latestVersion As String = "0.0.0"
                Dim documentID As String = ""
                For Each packId In idList
                    ' A StringVersion that SemVersion cannot parse throws here. The catch below
                    ' then logs it and the method returns Nothing.
                    Dim v = SemanticVersioning.SemVersion.Parse(packId.StringVersion)
                    If SemanticVersioning.SemVersion.Parse(latestVersion).CompareTo(v) < 0 Then
                        latestVersion = packId.StringVersion
                        dbid = packId.DatabaseID
                        documentID = packId.DocumentID
                    End If
                Next
                log.Debug("Package {0} has the highest Version number {1}", Function() New Object() {dbid, latestVersion})
                ' Loads the full document for the winner, using the database id and document id
                ' recorded in the loop.
                Dim doc As Document = Await _AccessProvider.GetItemAsync(dbid, _CollectionName, documentID)
                Dim docInfo As DocumentInfo = CosmosDBAccessProvider.DocInfoFromDocument(doc)
                ' The factory's CreateAsync delegate is invoked directly, because the document was
                ' fetched by id rather than through LoadAsync.
                Dim internalDBDoc As Task(Of InternalDBDocument) = InternalDBDocument.Factory.Default.CreateAsync.Invoke(docInfo)
                Dim result As InternalDBDocument = Await internalDBDoc
                log.Debug("Document {0} retrieved", Function() New Object() {doc.Id})
                Dim resources As ProjectResources = result.WrappedObject
                Return resources
            End If
        Catch ex As Exception
            ' Failures in the query, a version parse or the fetch are logged and swallowed, so
            ' callers cannot tell them apart from finding no package.
            log.Error(ex, "Exception while loading ResourcePackage")
        End Try
        ' Reached both when the list was empty and after a caught exception.
        Return Nothing
    End Function

    Async Function FindUserByMail(userEmail As String) As Task(Of FrameworkUser)
        ' Unlike the project loaders, returns raw DocumentInfo and converts its Data to
        ' FrameworkUser with ToObject.
        Dim resultDoc As DocumentInfo = Await Me.LoadWhereAsync($"c._DAT.UserEmail='{EscapeQueryValue(userEmail)}'")
        Dim result As FrameworkUser = resultDoc.Data.ToObject(Of FrameworkUser)

        Return (result)
    End Function

    Async Function FindUser(userID As String) As Task(Of FrameworkUser)
        ' Looks the user up by identity built from the id, not by a query on user fields.
        Dim resultDoc As DocumentInfo = Await Me.LoadAsync(pelnevio.Common.Utilities.DatabaseObjectIdentity.FromID(userID))
        Dim result As FrameworkUser = resultDoc.Data.ToObject(Of FrameworkUser)

        Return (result)
    End Function


    ''' <summary>
    ''' The two permissions are requested one after the other: data access scoped to the given
    ''' collection, then service access for the user.
    ''' </summary>
    Async Function GetToken(userID As String, sessionID As String, accessPointID As String, collectionName As String) As Task(Of ServiceKeychain)
        Dim dataToken As CosmosDBAccessProvider.PermissionToken = Await _AccessProvider.GetDataPermission(userID, collectionName)
        Dim serviceToken As CosmosDBAccessProvider.PermissionToken = Await _AccessProvider.GetServicePermission(userID)
        Dim result As New ServiceKeychain With {
            .ServiceToken = serviceToken,
            .DataToken = dataToken
        }
        Return result
    End Function

    Async Function LoadConfiguration(projectID As String, apURI As String) As Task(Of ProjectAccessPoint)
        ' Both conditions must hold, so an access point URI only matches inside the given project.
        Dim resultDoc As DocumentInfo = Await Me.LoadWhereAsync($"c._INF.ProjectID = '{EscapeQueryValue(projectID)}' AND c._DAT.AccessPointURI = '{EscapeQueryValue(apURI)}'")
        Dim result As ProjectAccessPoint = resultDoc.Data.ToObject(Of ProjectAccessPoint)

        Return (result)

    End Function

    Public Async Function LoadUserSettings(projectID As String, userID As String) As Task(Of DocumentInfo)
        ' Matches either settings definition, the literal UserSettings name or CustomSettings'
        ' full type name, under the given parent and user. The type name is inserted without
        ' escaping.
        Dim whereClause As String = $"(c._DAT.ParentID = '{EscapeQueryValue(projectID)}') AND ((c._INF.DefinitionID = 'pelnevio.todoService.UserSettings') OR (c._INF.DefinitionID = '{GetType(CustomSettings).FullName}')) AND (c._DAT.UserID = '{EscapeQueryValue(userID)}')"

        Return Await Me.LoadWhereAsync(whereClause)

    End Function

    ''' <summary>
    ''' Get all User Access Information for the specified user.
    ''' </summary>
    ''' <param name="user"></param>
    ''' <returns></returns>
    Async Function GetUserAccessInfoAsync(user As FrameworkUser) As Task(Of List(Of AccessInfo))
        Dim result As New List(Of AccessInfo)
        ' Descendants of the user's parent project are collected first. The parent itself is
        ' appended last, and only when ParentID differs from the fixed GUID checked below.
        Dim projects As List(Of DatabaseObjectIdentity) = Await GetSubProjectIDs(user.ParentID)
        If user.ParentID <> "00000000-0000-0000-0000-000000000000" Then
            projects.Add(New DatabaseObjectIdentity With {.DocumentID = user.ParentID})
        End If
        ' Each project and each of its access points is loaded with its own awaited LoadAsync, so
        ' round trips grow with projects times access points.
        For Each prjID As DatabaseObjectIdentity In projects
            Dim prjAccess As New AccessInfo
            Dim projectDoc As InternalDBDocument = Await Me.LoadAsync(Of InternalDBDocument)(prjID, InternalDBDocument.Factory.Default)
            prjAccess.Project = projectDoc.WrappedObject
            prjAccess.AccessPoints = New List(Of ProjectAccessPoint)
            Dim apIDs As List(Of DatabaseObjectIdentity) = Await GetAccessPointIDs(prjID)
            For Each apID As DatabaseObjectIdentity In apIDs
                Dim apDoc As InternalDBDocument = Await Me.LoadAsync(Of InternalDBDocument)(apID, InternalDBDocument.Factory.Default)
                prjAccess.AccessPoints.Add(apDoc.WrappedObject)
            Next
            result.Add(prjAccess)
        Next
        Return result
    End Function

    Private Async Function GetAccessPointIDs(forProject As DatabaseObjectIdentity) As Task(Of List(Of DatabaseObjectIdentity))
        ' ENDSWITH accepts any DefinitionID ending in ProjectAccessPoint, whatever namespace
        ' precedes it.
        Dim query As String = $"ENDSWITH(c._INF.DefinitionID,""ProjectAccessPoint"") AND (c._INF.ProjectID = ""{EscapeQueryValue(forProject.DocumentID)}"")"
        Dim result As List(Of DatabaseObjectIdentity) = New List(Of DatabaseObjectIdentity)(Await LoadIdsWhereAsync(query))
        Return result
    End Function

    Private Async Function GetSubProjectIDs(rootProjectID As String) As Task(Of List(Of DatabaseObjectIdentity))
        ' Direct children come first, then each child's descendants in child order. Example: root
        ' R with children A and B, and A with child A1: _GetSubProjectIDs(R) gives [A, B], the
        ' recursion for A yields [A1] and for B [], so the result is [A, B, A1].
        Dim result As List(Of DatabaseObjectIdentity) = Await Me._GetSubProjectIDs(rootProjectID)
        Dim collectedList As New List(Of DatabaseObjectIdentity)
        For Each projID As DatabaseObjectIdentity In result
            Dim subList As List(Of DatabaseObjectIdentity) = Await GetSubProjectIDs(projID.DocumentID)
            collectedList.AddRange(subList)
        Next
        result.AddRange(collectedList)
        Return result
    End Function

    Private Async Function _GetSubProjectIDs(projectID As String) As Task(Of List(Of DatabaseObjectIdentity))
        ' A project counts as a child when its _INF.ProjectID equals the parent's document ID.
        Dim query As String = $"ENDSWITH(c._INF.DefinitionID,""ProjectHeader"") AND (c._INF.ProjectID = ""{EscapeQueryValue(projectID)}"")"
        Dim resultList As List(Of DatabaseObjectIdentity) = New List(Of DatabaseObjectIdentity)(Await LoadIdsWhereAsync(query))
        Return resultList
    End Function

    Public Async Function UploadTo(collectionName As String, document As Document) As Task(Of HttpStatusCode)
        ' Only the status code is returned. Exceptions from UploadDocument reach the caller
        ' because nothing here catches them.
        Dim response As Microsoft.Azure.Documents.Client.ResourceResponse(Of Microsoft.Azure.Documents.Document) = Await Me._AccessProvider.UploadDocument(document, collectionName)
        Dim result As HttpStatusCode = response.StatusCode
        Return result

    End Function
#End Region

    ''' <summary>
    ''' Nothing becomes an empty string, so the clause compares against ''. Backslashes are doubled
    ''' first so the backslashes added for quotes are not doubled again: a\b becomes a\\b, and it's
    ''' becomes it\'s.
    ''' </summary>
    Private Shared Function EscapeQueryValue(value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("\", "\\").Replace("'", "\'").Replace("""", "\""")
    End Function

End Class
