Imports Newtonsoft.Json.Linq
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Definition

''' <summary>
''' A new record's values as the new-record command makes them (DataScaffoldAsync with the
''' program's BasicDefaultValueProvider): the defaults that the definition gives its fields.
''' </summary>
Public Class NewRecordDefaultsTests
    Private Shared ReadOnly Definitions As XElement =
        <Definitions xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance" ID="nd">
            <Object ID="job" Label="Auftrag">
                <Field xsi:type="Int" ID="priority" Label="Priorität" Default="3"/>
                <Field xsi:type="DateTime" ID="start" Label="Beginn" Default="today"><DateFlags>DateOnly</DateFlags></Field>
                <Field xsi:type="Text" ID="note" Label="Notiz"/>
            </Object>
        </Definitions>

    <Fact>
    Public Async Function NumberAndDateDefaultsFillANewRecord() As Task
        XMLHelper.Init(New Reflection.Assembly() {GetType(DefinitionBase).Assembly})
        Dim root = DefinitionBase.Deserialize(Of DefinitionCollection)(Definitions.ToString())
        root.Prepare()
        Dim data = Await DirectCast(root.GetDefinitions("job").Single(), DefinitionWithItems).DataScaffoldAsync(New BasicDefaultValueProvider)
        ' The Int default "3" is read back from the field's "_v" entry as a Long, so the expected
        ' value must be 3L and not the Integer 3.
        Assert.Equal(3L, data("priority")("_v").Value(Of Long)())
        ' The DateTime field's default "today" with the DateOnly flag has to equal Date.Today,
        ' which is the current date at midnight.
        Assert.Equal(Date.Today, data("start")("_v").Value(Of Date)())
        ' A field without a Default still gets a "_v" entry in the scaffold, and that entry holds
        ' a JSON null.
        Assert.Equal(JTokenType.Null, data("note")("_v").Type)
    End Function
End Class
