Imports pelnevio.todoService
Imports pelnevio.todoService.DBAccess

''' <summary>
''' This class shares the store fixture's database, and DB is the fixture's service store.
''' </summary>
<Collection("store")>
Public Class ServiceDBTests
    Private ReadOnly DB As ServiceDB

    Public Sub New(fixture As StoreFixture)
        ' xUnit builds a new instance for every test, so the Contains check keeps the
        ' ProjectHeader assembly from being added more than once.
        DB = fixture.Service
        ' As the program start does (017 FrameworkApplication).
        If Not InternalDBDocument.TypeAssemblies.Contains(GetType(ProjectHeader).Assembly) Then InternalDBDocument.TypeAssemblies.Add(GetType(ProjectHeader).Assembly)
    End Sub

    ''' <summary>
    ''' Wraps an internal object in an InternalDBDocument, saves it, and fails the test with the
    ''' exception text if the save does not succeed.
    ''' </summary>
    Private Async Function SaveAsync(item As InternalObjectBase) As Task
        Dim r = Await DB.SaveAsync(New InternalDBDocument(item))
        Assert.True(r.Success, r.LastException?.ToString())
    End Function

    <Fact>
    Public Async Function FindsAProjectByOrderNumber() As Task
        ' A fresh order number keeps projects saved by other tests in the same database from
        ' matching.
        Dim order = "A-" & StoreFixture.NewID()
        Dim project As New ProjectHeader With {.OrderNumber = order, .ProjectName = "Roof " & order, .DataCollectionName = "todo-roof"}
        Await SaveAsync(project)
        Await SaveAsync(New ProjectHeader With {.OrderNumber = "B-" & StoreFixture.NewID(), .ProjectName = "Other"})

        Dim found = Await DB.LoadProjectByOrderNumber(order)

        ' The "B-" project is not returned, and the found header carries the saved ID, name and
        ' collection name.
        Assert.Equal(project.ObjectID, found.ObjectID)
        Assert.Equal("Roof " & order, found.ProjectName)
        Assert.Equal("todo-roof", found.DataCollectionName)
    End Function

    <Fact>
    Public Async Function NewestResourcePackageUpToAStage() As Task
        Dim projectID = StoreFixture.NewID()
        ' Four packages of one project, each with its own stage and version string.
        For Each p In {("1.2.0", Enumerations.DeploymentStages.Deployed),
                       ("1.10.0-beta", Enumerations.DeploymentStages.Staged),
                       ("2.0.0-rc.1", Enumerations.DeploymentStages.Development),
                       ("2.0.0", Enumerations.DeploymentStages.Development)}
            Await SaveAsync(New ProjectResources With {.ParentID = projectID, .DeploymentStage = p.Item2,
                                                       .Definition = New CompiledDefinition With {.StringVersion = p.Item1}})
        Next
        ' Another project's newer package is not taken.
        Await SaveAsync(New ProjectResources With {.ParentID = StoreFixture.NewID(), .DeploymentStage = Enumerations.DeploymentStages.Deployed,
                                                   .Definition = New CompiledDefinition With {.StringVersion = "9.0.0"}})

        ' Without a stage argument the result is 1.2.0, the only Deployed package, so the Staged
        ' and Development ones are not taken.
        Assert.Equal("1.2.0", (Await DB.GetLatestResourcePackageAsync(projectID)).Definition.StringVersion)
        ' Versions as the check-in writes them: 1.10.0-beta is newer than 1.2.0 as a version, not as
        ' text, and a pre-release is older than its release.
        Assert.Equal("1.10.0-beta", (Await DB.GetLatestResourcePackageAsync(projectID, Enumerations.DeploymentStages.Staged)).Definition.StringVersion)
        ' Up to Development all four packages count. 2.0.0 beats 2.0.0-rc.1 as a release over its
        ' pre-release, and it also beats 1.10.0-beta.
        Assert.Equal("2.0.0", (Await DB.GetLatestResourcePackageAsync(projectID, Enumerations.DeploymentStages.Development)).Definition.StringVersion)
        ' A project with no packages yields Nothing rather than an error.
        Assert.Null(Await DB.GetLatestResourcePackageAsync(StoreFixture.NewID()))
    End Function
End Class
