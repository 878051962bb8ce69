Imports pelnevio.Common.Utilities.DataModel
Imports pelnevio.todoService.ServiceModel
Imports pelnevio.todoService.Syrenia.Expressions

''' <summary>
''' Each test builds its own task object through NewTaskAsync, but all of them share the definition
''' collection that SampleResources.LoadAsync caches.
''' </summary>
Public Class ServiceObjectTests

    ''' <summary>
    ''' Fills an empty scaffold of the "task" definition and adds one "items" entry. It returns the
    ''' service object together with that entry's key, which the tests need to build paths such as
    ''' items[key].qty.
    ''' </summary>
    Private Shared Async Function NewTaskAsync() As Task(Of (Obj As ServiceObject, EntryID As String))
        Dim root = Await SampleResources.LoadAsync()
        Dim model As New TodoObjectModel(root.GetDefinitions("task").Single().GetEmptyDataScaffold())
        model.SetValue("title", "Dach prüfen")
        ' Int fields are given Long values. 2 matches the Val of the shared "states" choice whose
        ' text the tests later expect as the formatted value.
        model.SetValue("status", 2L)
        ' owner is a MultiPick reference, so it takes a list of IDs. "u1" is the same ID the
        ' Syrenia test sets as OwnerID.
        model.SetValue("owner", New List(Of String) From {"u1"})
        ' AddSubObject returns the key of the new entry, which is then used inside the path on the
        ' next line.
        Dim entry = model.AddSubObject("items")
        model.SetValue($"items[{entry}].qty", 3L)

        ' The provider gets a new SampleResources over the same root rather than the loader that
        ' Load attached to it.
        Dim provider As New DataModelProvider(New SampleResources(root))
        Return (provider.CreateServiceObjectNew("task", model.GetJObject()), entry)
    End Function

    <Fact>
    Public Async Function FieldsAndSubObjectEntriesAreReadAndWrittenByPath() As Task
        Dim t = Await NewTaskAsync()
        Dim task = t.Obj

        Assert.Equal("Dach prüfen", task.GetChild(Of Field)("title").CurrentValue)
        Assert.Equal("in Arbeit", task.GetChild(Of Field)("status").FormattedValue)
        Assert.Equal(3L, task.GetChild(Of Field)($"items[{t.EntryID}].qty").CurrentValue)

        Dim changed = task.GetModel()
        changed.SetValue("title", "Dach neu")
        changed.SetValue($"items[{t.EntryID}].qty", 5L)
        ' Update is expected to return True because title and qty differ. Feeding back the
        ' object's own unchanged model must return False.
        Assert.True(task.Update(changed))
        Assert.False(task.Update(task.GetModel()))

        Assert.Equal("Dach neu", task.GetChild(Of Field)("title").CurrentValue)
        Assert.Equal(5L, task.GetChild(Of Field)($"items[{t.EntryID}].qty").CurrentValue)
    End Function

    <Fact>
    Public Async Function ObjectExportsAsXml() As Task
        Dim task = (Await NewTaskAsync()).Obj

        ' The export is expected to use the definition ID as the element name, an Id attribute,
        ' Val for plain values, Txt for choice text, Ref for references and an Entry per
        ' sub-object entry.
        Dim xml = XElement.Parse(task.ToXml(New XMLExportOptions))

        Assert.Equal("task", xml.Name.LocalName)
        Assert.Equal(task.ID, xml.Attribute("Id").Value)
        Assert.Equal("Dach prüfen", xml.Element("title").Element("Val").Value)
        Assert.Equal("in Arbeit", xml.Element("status").Element("Txt").Value)
        Assert.Equal("u1", xml.Element("owner").Element("Ref").Value)
        Assert.Equal("3", xml.Element("items").Element("Entry").Element("qty").Element("Val").Value)
        ' ExcludedPaths drops the named field's element from the export.
        Assert.Null(XElement.Parse(task.ToXml(New XMLExportOptions With {.ExcludedPaths = "title"})).Element("title"))
    End Function

    <Theory>
    <InlineData("<MatchDefinition>task</MatchDefinition><Equals p=""title"">dach PRÜFEN</Equals><MoreThan p=""status"">1</MoreThan><IsOwned p=""owner"" />", True)>
    <InlineData("<Equals p=""title"">Keller</Equals>", False)>
    <InlineData("<MoreThan p=""status"">2</MoreThan>", False)>
    <InlineData("<MatchDefinition>contact</MatchDefinition>", False)>
    Public Async Function ObjectMatchesSyreniaExpression(conditions As String, expected As Boolean) As Task
        Dim task = (Await NewTaskAsync()).Obj
        ' OwnerID is Shared, so its value stays set for every later test in the process. IsOwned
        ' in the first row is checked against it.
        ServiceObject.OwnerID = "u1"
        ' The conditions sit in one Conjunction, so all of them must hold. The first row expects
        ' "dach PRÜFEN" to equal the title despite the case difference. The third row fails
        ' because status 2 is not more than 2, and the fourth because the object's definition is
        ' "task".
        Dim where = XMLHelper.DeserializeFromString(Of RootExpression)($"<Where><Conjunction>{conditions}</Conjunction></Where>")

        ' ReturnFalse is the fallback passed in for conditions that cannot be evaluated.
        Assert.Equal(expected, Await where.MatchAsync(task, ExpressionBase.FallbackResults.ReturnFalse))
    End Function
End Class
