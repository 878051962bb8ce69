Imports Newtonsoft.Json.Linq
Imports pelnevio.todoService.Definition

Public Class InstantObjectTests

    ''' <summary>
    ''' Runs before each test, because xUnit creates a new instance per test.
    ''' </summary>
    Public Sub New()
        ' As the program starts: the locator is set up before any definition is made.
        TodoServiceLocator.SetAssemblies(GetType(InstantObjectTests).Assembly, Nothing)
    End Sub

    <Fact>
    Public Sub InstantObjectBecomesADefinitionForAServiceObject()
        ' Fields are added in call order, and ToDefinition is expected to keep that order.
        Dim instant = InstantObjectFactory.NewObject("quick.Contact", "Kontakt").AddText("name", "Name").AddInteger("age", "Alter")

        Dim def = instant.ToDefinition()

        Assert.Equal("quick.Contact", def.ID)
        Assert.Equal({"name", "age"}, def.GetFields().Select(Function(f) f.ID))
        ' Each field is expected to refer back to the very definition object it came from.
        Assert.Same(def, def.GetFields().First().ParentDefinition)
        ' Each field maps to an object whose "_v" holds the value, the same shape Record uses in
        ' ItemCacheTests.
        Dim so = DataModelProvider.CreateInstantServiceObject(def, New JObject(New JProperty("name", New JObject(New JProperty("_v", "Ada")))))
        ' The service object's identity is expected to carry the definition's ID.
        Assert.Equal("quick.Contact", so.CurrentID.DefinitionID)
    End Sub

End Class
