Imports pelnevio.Common.WPFControls

Public Class ToolCollectionTests

    Private Class Tool
        Implements IToolViewModel

        Public Sub New(title As String)
            Me.Title = title
        End Sub

        Public Property IsSelected As Boolean Implements IToolViewModel.IsSelected
        Public ReadOnly Property Title As String Implements IToolViewModel.Title
        Public ReadOnly Property Icon As String = "flask" Implements IToolViewModel.Icon
    End Class

    Private Shared Function PageTitles(tools As ToolCollection) As String()
        Return tools.Pages.Select(Function(p) String.Join(",", p.Tools.Select(Function(t) t.Title))).ToArray()
    End Function

    <Fact>
    Public Sub Tools_AreSpreadEvenlyOverPages_FullPageToolsFirst_PinnedToolsOnNoPage()
        Dim tools As New ToolCollection With {.ToolsPerPage = 4}
        For Each name In {"a", "b", "c", "d", "e"}
            tools.Tools.Add(New ToolCollection.ToolContainer(New Tool(name), tools))
        Next
        tools.Tools.Add(New ToolCollection.ToolContainer(New Tool("full"), tools) With {.IsFullPage = True})
        tools.Tools.Add(New ToolCollection.ToolContainer(New Tool("pinned"), tools) With {.IsPinned = True})

        ' Five tools at four per page make two pages of three and two, after the full-page tool's own page.
        Assert.Equal({"full", "a,b,c", "d,e"}, PageTitles(tools))
        Assert.Equal("pinned", Assert.Single(tools.Pinned).Title)
        ' Adding a tool shows the last page.
        Assert.Equal(2, tools.CurrentPage)
    End Sub

    <Fact>
    Public Sub Unpinning_PutsTheToolBackOnAPage()
        Dim tools As New ToolCollection With {.ToolsPerPage = 2}
        Dim pinned = New ToolCollection.ToolContainer(New Tool("p"), tools) With {.IsPinned = True}
        tools.Tools.Add(New ToolCollection.ToolContainer(New Tool("a"), tools))
        tools.Tools.Add(pinned)
        Assert.Equal({"a"}, PageTitles(tools))

        pinned.IsPinned = False

        Assert.Equal({"a,p"}, PageTitles(tools))
    End Sub
End Class
