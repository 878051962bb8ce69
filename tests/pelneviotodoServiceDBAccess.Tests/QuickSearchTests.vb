Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.DBAccess
Imports pelnevio.todoService.Definition

<Collection("store")>
Public Class QuickSearchTests
    Private ReadOnly F As StoreFixture

    Public Sub New(fixture As StoreFixture)
        F = fixture
    End Sub

    ''' <summary>
    ''' In object "site", street and city carry the QuickSearch flag and note does not, so only
    ''' street and city are searched.
    ''' </summary>
    Private Const Definitions As String = "<?xml version=""1.0""?>
<Definitions xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" ID=""qs"">
  <Object ID=""site"" Label=""Baustelle"">
    <Field xsi:type=""Text"" ID=""street"" Label=""Strasse"" Flags=""QuickSearch"" />
    <Field xsi:type=""Text"" ID=""city"" Label=""Ort"" Flags=""QuickSearch"" />
    <Field xsi:type=""Text"" ID=""note"" Label=""Notiz"" />
  </Object>
</Definitions>"

    <Fact>
    Public Async Function QuickSearchOverTheQuickSearchFields() As Task
        ' XMLHelper is given the assembly that holds the definition types before deserializing.
        ' Prepare runs before SearchOptions.Init, which receives the root and a result maximum of
        ' 2.
        XMLHelper.Init(New Reflection.Assembly() {GetType(DefinitionBase).Assembly})
        Dim root = DefinitionBase.Deserialize(Of DefinitionCollection)(Definitions)
        root.Prepare()
        SearchOptions.Init(root, 2)
        Dim main = StoreFixture.NewID()
        Dim station = StoreFixture.NewID()
        Await F.SaveAsync(main, StoreFixture.Fields("street", "Hauptstrasse 1", "city", "Bonn"), "site")
        Await F.SaveAsync(station, StoreFixture.Fields("street", "Bahnhofstr 2", "city", "Hamm"), "site")
        Await F.SaveAsync(StoreFixture.NewID(), StoreFixture.Fields("street", "Gartenweg", "city", "Bonn", "note", "Hauptsache"), "site")

        ' Begins with "ha" in street or city, in any case; the note is no quick-search field.
        Dim found = Await F.Customers.QuickSearch(" HA")
        ' " HA" matches "Hauptstrasse 1" on the first record and "Hamm" on the second. The third
        ' matches only through "Hauptsache" in note, so it is excluded, leaving 2 results within
        ' the maximum. The leading space and the upper case must not prevent matches.
        Assert.False(found.TooManyResults)
        Assert.Equal(2L, found.ResultCount)
        Assert.Equal({main, station}.OrderBy(Function(s) s), found.Results.Select(Function(r) r.DocumentID).OrderBy(Function(s) s))

        ' Three records start with "b": more than the maximum of two.
        Dim tooMany = Await F.Customers.QuickSearch("b")
        ' "b" matches "Bahnhofstr" and both "Bonn" records, which is 3 and above the maximum of 2.
        ' The search therefore reports too many results with the count and gives no Results.
        Assert.True(tooMany.TooManyResults)
        Assert.Equal(3L, tooMany.ResultCount)
        Assert.Null(tooMany.Results)
    End Function
End Class
