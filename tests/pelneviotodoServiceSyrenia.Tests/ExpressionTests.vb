Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' TestRecord, TestProvider and TextFormatter are small in-test implementations of the library's
''' interfaces, so the expression tree can be matched, given parameter values and formatted without
''' a database.
''' </summary>
Public Class ExpressionTests

    ''' <summary>A record as the expressions see it: a definition ID and text fields.</summary>
    Private Class TestRecord
        Implements IBoolMatchable

        ''' <summary>
        ''' The default "task" lets a fresh TestRecord pass MatchDefinition("task") and
        ''' RootExpression.FromDefinitions("note,task") without further setup.
        ''' </summary>
        Public DefinitionID As String = "task"
        ''' <summary>
        ''' Fields are keyed by path. A path absent from the dictionary counts as empty and never
        ''' matches any value.
        ''' </summary>
        Public Fields As New Dictionary(Of String, String)

        ''' <summary>
        ''' The ContainsKey check short-circuits with AndAlso, so a missing path gives False before
        ''' Fields(path) could throw KeyNotFoundException. Otherwise the decision is
        ''' MatchBase.MatchString, the same routine the MatchStringRules theory calls directly.
        ''' </summary>
        Public Function MatchValueAsync(path As String, value As String, matchType As MatchTypes, matchOptions As MatchOptions) As Task(Of Boolean) Implements IBoolMatchable.MatchValueAsync
            Return Task.FromResult(Fields.ContainsKey(path) AndAlso MatchBase.MatchString(Fields(path), value, matchType, matchOptions))
        End Function
        Public Function IsEmptyAsync(path As String) As Task(Of Boolean) Implements IBoolMatchable.IsEmptyAsync
            ' Empty means the key is absent. A field stored with the text "" still counts as not
            ' empty.
            Return Task.FromResult(Not Fields.ContainsKey(path))
        End Function
        Public Function MatchDocumentStatus(intValue As Integer) As Boolean Implements IBoolMatchable.MatchDocumentStatus
            ' Only status 1 matches; every other status value gives False.
            Return intValue = 1
        End Function
        ''' <summary>
        ''' This and the members below return fixed answers: every path is valid, and nothing is
        ''' owned or made by any user. The tests therefore depend only on fields, definition and
        ''' status.
        ''' </summary>
        Public Function IsValidAsync(path As String) As Task(Of Boolean) Implements IBoolMatchable.IsValidAsync
            Return Task.FromResult(True)
        End Function
        Public Function IsOwnedAsync(path As String) As Task(Of Boolean) Implements IBoolMatchable.IsOwnedAsync
            Return Task.FromResult(False)
        End Function
        Public Function MatchDefinition(definition As String) As Boolean Implements IBoolMatchable.MatchDefinition
            ' Compared with VB's = operator against DefinitionID, so "mail" fails against "task"
            ' and the FromDefinitions test can tell the two records apart.
            Return definition = DefinitionID
        End Function
        Public Function MadeByCurrentUser() As Boolean Implements IBoolMatchable.MadeByCurrentUser
            Return False
        End Function
        Public Function MadeByUser(userID As String) As Boolean Implements IBoolMatchable.MadeByUser
            Return False
        End Function
    End Class

    ''' <summary>Resolves ParameterName from a dictionary; keeps the local value otherwise.</summary>
    Private Class TestProvider
        Implements IValueProvider

        ''' <summary>
        ''' Values is indexed without a check in GetValue, so a ParameterName missing from this
        ''' dictionary throws KeyNotFoundException.
        ''' </summary>
        Public Values As New Dictionary(Of String, Object)
        ''' <summary>
        ''' Parameters are kept in the order they are added and their names are dropped. Only
        ''' position counts, which is what a placeholder such as {0} in RawQuery refers to.
        ''' </summary>
        Public Params As New List(Of Object)

        Public Function GetParameters() As List(Of Object) Implements IValueProvider.GetParameters
            Return Params
        End Function
        Public Function GetValue(source As IResolvableValue, localValue As Object) As Object Implements IValueProvider.GetValue
            ' A non-empty ParameterName wins over the local value. In VB, Nothing <> "" is False,
            ' so a ParameterName of Nothing also falls through to localValue.
            If source.ParameterName <> "" Then Return Values(source.ParameterName)
            Return localValue
        End Function
        Public Sub AddParameter(name As String, value As Object) Implements IValueProvider.AddParameter
            ' The name argument is ignored; only the value is stored.
            Params.Add(value)
        End Sub
    End Class

    ''' <summary>
    ''' This builds three parts that must all hold: definition "task", state equal to "Open", and a
    ''' title starting with "fix". The order of Items matters, because the XML test reads Items(2)
    ''' back as the StartsWith part.
    ''' </summary>
    Private Shared Function OpenTaskFilter() As RootExpression
        Dim all As New Conjunction()
        all.Items.Add(New MatchDefinition() With {.TextValue = "task"})
        all.Items.Add(MatchPathBase.MakeNew(Of MatchFull)("state", "Open"))
        all.Items.Add(MatchPathBase.MakeNew(Of StartsWith)("title", "fix"))
        Return New RootExpression() With {.Expression = all}
    End Function

    <Fact>
    Public Async Function ConjunctionMatchesRecordOnlyWhenEveryPartMatches() As Task
        ' The record's "open" and "Fix the roof" differ in case from the filter's "Open" and
        ' "fix", yet the first assertion expects a match. Plain matching therefore ignores case,
        ' as the first MatchStringRules row also shows.
        Dim record As New TestRecord()
        record.Fields("state") = "open"
        record.Fields("title") = "Fix the roof"
        Dim filter = OpenTaskFilter()

        Assert.True(Await filter.MatchAsync(record, ExpressionBase.FallbackResults.ReturnFalse))
        ' Changing one field breaks one part of the Conjunction, and that alone makes the whole
        ' filter fail.
        record.Fields("state") = "closed"
        Assert.False(Await filter.MatchAsync(record, ExpressionBase.FallbackResults.ReturnFalse))
    End Function

    <Fact>
    Public Async Function XmlCopyOfFilterKeepsTreeAndMatchTypes() As Task
        ' The filter is round-tripped through XmlSerializer in memory, via StringWriter and
        ' StringReader. No file is involved.
        Dim serializer As New XmlSerializer(GetType(RootExpression))
        Dim text As New StringWriter()
        serializer.Serialize(text, OpenTaskFilter())
        Dim copy = DirectCast(serializer.Deserialize(New StringReader(text.ToString())), RootExpression)
        Dim record As New TestRecord()
        record.Fields("state") = "open"
        ' "roof: fix" contains "fix" but does not start with it. Definition and state still match,
        ' so only the title part decides, and the copy must reject the record.
        record.Fields("title") = "roof: fix"

        ' StartsWith must come back as StartsWith (not the Equals default of MatchTypes).
        Assert.Equal(MatchTypes.StartsWith, DirectCast(DirectCast(copy.Expression, Conjunction).Items(2), MatchPathBase).MatchType)
        Assert.False(Await copy.MatchAsync(record, ExpressionBase.FallbackResults.ReturnFalse))
    End Function

    <Fact>
    Public Async Function FromDefinitionsMatchesAnyListedDefinition() As Task
        ' The argument is a comma-separated list. Records whose definition is "note" or "task"
        ' match, while "mail" matches neither entry.
        Dim filter = RootExpression.FromDefinitions("note,task")

        Assert.True(Await filter.MatchAsync(New TestRecord(), ExpressionBase.FallbackResults.ReturnFalse))
        Assert.False(Await filter.MatchAsync(New TestRecord() With {.DefinitionID = "mail"}, ExpressionBase.FallbackResults.ReturnFalse))
    End Function

    <Fact>
    Public Async Function FailingMatchFallsBackAsAsked() As Task
        ' No Expression is assigned, so matching cannot succeed on its own. The second argument
        ' decides the answer: ReturnFalse yields False and Ignore yields True.
        Dim broken As New RootExpression()

        Assert.False(Await broken.MatchAsync(New TestRecord(), ExpressionBase.FallbackResults.ReturnFalse))
        Assert.True(Await broken.MatchAsync(New TestRecord(), ExpressionBase.FallbackResults.Ignore))
    End Function

    ''' <summary>
    ''' Reading the rows in order: Equals ignores case unless RespectCase is set.
    ''' NoWhitespacetrimming keeps the spaces of " open ", so it no longer equals "open". EndsWith
    ''' also ignores case. MoreThan compares text, so "b" is above "a". EqualsAny splits "a, b ,c"
    ''' at commas and finds "b" despite the spaces. With Contains, "roof" holds "oo", which is
    ''' enough for MatchAnyFromList but not for MatchAllFromList, since "x" is absent. Passthrough
    ''' does not match here.
    ''' </summary>
    <Theory>
    <InlineData("Open", "open", MatchTypes.Equals, MatchOptions.None, True)>
    <InlineData("Open", "open", MatchTypes.Equals, MatchOptions.RespectCase, False)>
    <InlineData(" open ", "open", MatchTypes.Equals, MatchOptions.NoWhitespacetrimming, False)>
    <InlineData("Fix the roof", "ROOF", MatchTypes.EndsWith, MatchOptions.None, True)>
    <InlineData("Fix the roof", "the", MatchTypes.Contains, MatchOptions.None, True)>
    <InlineData("b", "a", MatchTypes.MoreThan, MatchOptions.None, True)>
    <InlineData("b", "a, b ,c", MatchTypes.EqualsAny, MatchOptions.None, True)>
    <InlineData("roof", "x,oo", MatchTypes.Contains, MatchOptions.MatchAnyFromList, True)>
    <InlineData("roof", "x,oo", MatchTypes.Contains, MatchOptions.MatchAllFromList, False)>
    <InlineData("roof", "ro", MatchTypes.Passthrough, MatchOptions.None, False)>
    Public Sub MatchStringRules(value As String, withValue As String, matchType As MatchTypes, options As MatchOptions, expected As Boolean)
        Assert.Equal(expected, MatchBase.MatchString(value, withValue, matchType, options))
    End Sub

    ''' <summary>
    ''' For numbers, BeforeDate holds for equal values (3 against 3 gives True). Contains is not a
    ''' numeric comparison and gives False.
    ''' </summary>
    <Theory>
    <InlineData(5.0, 3.0, MatchTypes.MoreThan, True)>
    <InlineData(5.0, 3.0, MatchTypes.LessThan, False)>
    <InlineData(3.0, 3.0, MatchTypes.BeforeDate, True)>
    <InlineData(3.0, 3.0, MatchTypes.Contains, False)>
    Public Sub MatchNumberRules(value As Double, withValue As Double, matchType As MatchTypes, expected As Boolean)
        Assert.Equal(expected, MatchBase.MatchNumber(value, withValue, matchType, MatchOptions.None))
    End Sub

    <Fact>
    Public Sub FormatterBuildsQueryWithValuesFromRootProvider()
        ' The owner part has no local value, only ParameterName "who". The text it formats to
        ' therefore comes from the provider's Values entry, which is reached through the root's
        ' ValueProvider.
        Dim provider As New TestProvider()
        provider.Values("who") = "alice"
        Dim either As New Disjunction()
        either.Items.Add(New MatchDefinition() With {.TextValue = "task*"})
        either.Items.Add(New MatchFull() With {.Path = "owner", .ParameterName = "who"})
        ' The Prefix "WHERE " and an empty OrderBy make GetQuery's result just the prefix followed
        ' by the filled-in RawQuery.
        Dim root As New RootExpression() With {.ValueProvider = provider, .Expression = either, .Prefix = "WHERE ", .OrderBy = ""}
        ' The 42 is the first parameter, so it fills {0} in RawQuery, giving "(c.n = 42)" in the
        ' query asserted below.
        root.AddParameter(42)
        root.RawQuery = "(c.n = {0})"

        ' "task*" is passed through as written: the formatter prints the value and does not expand
        ' the wildcard.
        Assert.Equal("[def task* OR owner = alice]", root.Expression.ToString(New TextFormatter()))
        ' DefaultFormatter is Shared, so this assignment stays in force for any later code in the
        ' same process. It is set before GetQuery is called.
        ExpressionBase.DefaultFormatter = New TextFormatter()
        Assert.Equal("WHERE (c.n = 42)", root.GetQuery())
    End Sub

    ''' <summary>Writes expressions as short text; only the kinds the tests use.</summary>
    Private Class TextFormatter
        Implements IExpressionFormatter

        ''' <summary>
        ''' Each child is formatted by calling i.ToString(Me) with this same formatter, so nested
        ''' collections recurse. A Disjunction of two parts becomes "[def task* OR owner = ...]".
        ''' </summary>
        Private Function Join(e As ExpressionCollectionBase, glue As String) As String
            Return "[" & String.Join(glue, e.Items.Select(Function(i) i.ToString(Me))) & "]"
        End Function
        Public Function Format(e As Conjunction) As String Implements IExpressionFormatter.Format
            Return Join(e, " AND ")
        End Function
        Public Function Format(e As Disjunction) As String Implements IExpressionFormatter.Format
            Return Join(e, " OR ")
        End Function
        Public Function Format(e As MatchFull) As String Implements IExpressionFormatter.Format
            ' The result is path, " = ", then the value as resolved, so a parameterised value
            ' shows its looked-up content.
            Return $"{e.Path} = {e.Value}"
        End Function
        Public Function Format(e As MatchDefinition) As String Implements IExpressionFormatter.Format
            Return $"def {e.Value}"
        End Function
        Public Function Format(e As IsCreatedByThisUser) As String Implements IExpressionFormatter.Format
            ' This and every Format overload below throw NotSupportedException. Formatting any
            ' kind other than Conjunction, Disjunction, MatchFull or MatchDefinition fails the
            ' test at once.
            Throw New NotSupportedException()
        End Function
        Public Function Format(e As IsCreatedByUser) As String Implements IExpressionFormatter.Format
            Throw New NotSupportedException()
        End Function
        Public Function Format(e As StartsWith) As String Implements IExpressionFormatter.Format
            Throw New NotSupportedException()
        End Function
        Public Function Format(e As EndsWith) As String Implements IExpressionFormatter.Format
            Throw New NotSupportedException()
        End Function
        Public Function Format(e As MatchDocumentStatus) As String Implements IExpressionFormatter.Format
            Throw New NotSupportedException()
        End Function
        Public Function Format(e As IsEmpty) As String Implements IExpressionFormatter.Format
            Throw New NotSupportedException()
        End Function
        Public Function Format(e As IsValid) As String Implements IExpressionFormatter.Format
            Throw New NotSupportedException()
        End Function
        Public Function Format(e As MoreThan) As String Implements IExpressionFormatter.Format
            Throw New NotSupportedException()
        End Function
        Public Function Format(e As BeforeDate) As String Implements IExpressionFormatter.Format
            Throw New NotSupportedException()
        End Function
        Public Function Format(e As LessThan) As String Implements IExpressionFormatter.Format
            Throw New NotSupportedException()
        End Function
        Public Function Format(e As IsLike) As String Implements IExpressionFormatter.Format
            Throw New NotSupportedException()
        End Function
        Public Function Format(e As IsOwned) As String Implements IExpressionFormatter.Format
            Throw New NotSupportedException()
        End Function
        Public Function Format(e As Contains) As String Implements IExpressionFormatter.Format
            Throw New NotSupportedException()
        End Function
        Public Function Format(e As MatchAlways) As String Implements IExpressionFormatter.Format
            Throw New NotSupportedException()
        End Function
        Public Function Format(e As AfterDate) As String Implements IExpressionFormatter.Format
            Throw New NotSupportedException()
        End Function
        Public Function Format(e As MatchNever) As String Implements IExpressionFormatter.Format
            Throw New NotSupportedException()
        End Function
        Public Function Format(e As NewerThan) As String Implements IExpressionFormatter.Format
            Throw New NotSupportedException()
        End Function
        Public Function Format(e As Passthrough) As String Implements IExpressionFormatter.Format
            Throw New NotSupportedException()
        End Function
        Public Function Format(e As EqualsAny) As String Implements IExpressionFormatter.Format
            Throw New NotSupportedException()
        End Function
        Public Function Format(e As ContainsAny) As String Implements IExpressionFormatter.Format
            Throw New NotSupportedException()
        End Function
        Public Function Format(e As ContainsAll) As String Implements IExpressionFormatter.Format
            Throw New NotSupportedException()
        End Function
    End Class
End Class
