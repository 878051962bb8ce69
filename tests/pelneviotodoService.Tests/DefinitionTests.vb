Imports System.Globalization
Imports System.Threading

Public Class DefinitionTests

    <Fact>
    Public Async Function DefinitionResolvesImportOverrideAndAbstractBase() As Task
        Dim root = Await SampleResources.LoadAsync()
        Dim task = root.GetDefinitions("task").Single()
        Dim contact = root.GetDefinitions("contact").Single()

        ' The abstract base adds its field; imported choices format the status.
        Assert.IsAssignableFrom(Of DefinitionDateTime)(task.FindDefinitionByID("created"))
        Assert.Equal("in Arbeit", DirectCast(task.FindDefinitionByID("status"), DefinitionFieldBase).FormatValue(2L))
        ' The import keeps its own fields, takes the local override and drops what is removed.
        Assert.Equal("Kontakt (lokal)", contact.Label)
        Assert.Equal("name", contact.FindFirstDefinitionByLabel("Name").ID)
        Assert.Equal("Telefon (lokal)", contact.FindDefinitionByID("phone").Label)
        Assert.Null(contact.FindDefinitionByID("fax"))
        ' Fields by label (also inside a content group) and by ID; paths as the records use them.
        Assert.Equal("note", root.FindFirstDefinitionByLabel("Notiz").ID)
        Assert.Equal("items.qty", root.FindDefinitionByID("qty").DirectPath)
    End Function

    <Fact>
    Public Async Function FlagsAttributeDrivesFieldAndObjectChecks() As Task
        Dim root = Await SampleResources.LoadAsync()
        Dim title = DirectCast(root.FindDefinitionByID("title"), DefinitionFieldBase)

        Assert.True(title.IsRequired)
        Assert.False(DirectCast(root.FindDefinitionByID("hours"), DefinitionFieldBase).IsRequired)
        Assert.True(DirectCast(title.GetClone(), DefinitionFieldBase).IsRequired)
        Assert.Equal("task", root.FrameworkUserDefinition.ID)
    End Function

    ''' <summary>
    ''' A stored value (JSON as in the record) is read by the field's codec, written back as the
    ''' record model writes it and read again; both format to the same text.
    ''' </summary>
    <Theory>
    <InlineData("title", """Dach prüfen""", "Dach prüfen")>
    <InlineData("hours", "7", "7")>
    <InlineData("cost", "1234.5", "1234,50")>
    <InlineData("due", """2026-03-05T00:00:00""", "05.03.2026")>
    <InlineData("status", "2", "in Arbeit")>
    <InlineData("material", "[1,3]", "Schiefer,Blech")>
    <InlineData("effort", "[{""Value"":1,""Weight"":50},{""Value"":2,""Weight"":100}]", "Blech:halb,Ziegel:ganz")>
    <InlineData("duration", """01:30:00""", "01:30:00")>
    <InlineData("period", "{""Ranges"":[{""Key"":4,""Value"":{""BeginDate"":""2026-03-02T00:00:00"",""EndDate"":""2026-03-06T00:00:00""}}]}", "02.03.2026 - 06.03.2026: 4")>
    <InlineData("owner", "[""u1"",""u2""]", "u1,u2")>
    <InlineData("site", """50.7, 7.125""", "50.7, 7.125")>
    Public Async Function FieldValueRoundTripsAndFormats(fieldID As String, stored As String, shown As String) As Task
        Dim field = DirectCast((Await SampleResources.LoadAsync()).FindDefinitionByID(fieldID), DefinitionFieldBase)
        Dim culture = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Try
            Dim value = field.DeSerializeFromJToken(JToken.Parse(stored))
            Dim again = field.DeSerializeFromJToken(JToken.FromObject(value))

            Assert.Equal(shown, AsText(field, value))
            Assert.Equal(shown, AsText(field, again))
        Finally
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Function

    ''' <summary>
    ''' References are not formatted by their definition; their text form is the XML export.
    ''' </summary>
    Private Shared Function AsText(field As DefinitionFieldBase, value As Object) As String
        If TypeOf field Is DefinitionObjectReference Then
            Return String.Join(",", field.GetXElements(JToken.FromObject(value), New XMLExportOptions).Select(Function(e) e.Value))
        End If
        Return field.FormatValue(value).TrimEnd()
    End Function

    <Fact>
    Public Async Function InvalidValuesAreRefused() As Task
        Dim root = Await SampleResources.LoadAsync()

        Assert.Throws(Of ArgumentException)(Function() DirectCast(root.FindDefinitionByID("hours"), DefinitionFieldBase).SerializeToString("7"))
        Assert.Null(DirectCast(root.FindDefinitionByID("due"), DefinitionFieldBase).DeSerializeFromJToken(New JValue("kein Datum")))
        Assert.Throws(Of FormatException)(Function() DirectCast(root.FindDefinitionByID("material"), DefinitionFieldBase).ConvertValue("1,x"))
    End Function
End Class
