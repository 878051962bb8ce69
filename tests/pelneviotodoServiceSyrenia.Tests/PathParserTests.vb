Imports pelnevio.todoService.Syrenia.Pathing

Public Class PathParserTests

    <Fact>
    Public Sub FieldPathWithQualifierAndRangeParsesIntoNodes()
        ' Dots split the path into three nodes. The braces give the middle node its Qualifier text
        ' without the braces, and "#1-3" gives its Long bounds 1 and 3. ToString rebuilds that
        ' node's segment exactly.
        Dim nodes = Parser.Parse("customer.orders{state='open'}#1-3.name").ToList()

        Assert.Equal({"customer", "orders", "name"}, nodes.Select(Function(n) n.Identifier))
        Assert.Equal("state='open'", nodes(1).Qualifier)
        Assert.Equal(1L, nodes(1).QuantifierLow)
        Assert.Equal(3L, nodes(1).QuantifierHigh)
        Assert.Equal("orders{state='open'}#1-3", nodes(1).ToString())
    End Sub

    <Fact>
    Public Sub GuidQualifierIsKeptAsText()
        ' A GUID between braces stays raw Qualifier text; it is not parsed into parts.
        Dim node = Parser.Parse("orders{3f2504e0-4f89-11d3-9a0c-0305e82c3301}").Single()

        Assert.Equal("3f2504e0-4f89-11d3-9a0c-0305e82c3301", node.Qualifier)
    End Sub

    ''' <summary>
    ''' Refused inputs: a "#" with no number, an empty segment between two dots, an unclosed brace,
    ''' a range with no upper bound, and a "$" inside a name. Each must end in ANTLR's
    ''' ParseCanceledException.
    ''' </summary>
    <Theory>
    <InlineData("orders#")>
    <InlineData("customer..name")>
    <InlineData("orders{state='open'")>
    <InlineData("orders#1-")>
    <InlineData("order$")>
    Public Sub MalformedPathIsRefused(path As String)
        Assert.Throws(Of Antlr4.Runtime.Misc.ParseCanceledException)(Sub() Parser.Parse(path))
    End Sub
End Class
