Imports pelnevio.todoService.Common

Public Class ScribanJobTests

    <Fact>
    Public Async Function JsonJobRendersTemplateWithEscapedValues() As Task
        ' The "&" in the JSON value is expected as "&amp;" in the output, while the template's own
        ' markup stays unchanged and the number 6 renders as-is.
        Dim result = Await ScribanJsonJob.RenderAsync("<p>{{ kunde.name }} ({{ nr }})</p>", "{""kunde"": {""name"": ""Anna & Ben""}, ""nr"": 6}")

        Assert.Equal("<p>Anna &amp; Ben (6)</p>", result)
    End Function

End Class
