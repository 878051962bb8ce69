Imports Microsoft.VisualBasic
Imports pelnevio.Common
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Syrenia.Expressions
Imports NLog

Namespace Expressions
' This class provides formatting for the specified DB structure, which is different from the standard OData one.
Public Class DBItemFormatter
    Implements IExpressionFormatter

    Public Delegate Function ValueFormatterDelegate(expression As MatchBase) As String
#Region "Fields"

    ''' <summary>
    ''' When set, replaces all of FormatValue's quoting rules; GetSubExpressions and the STARTSWITH
    ''' branch of MatchDefinition do their own quoting without it.
    ''' </summary>
    Private _ValueFormatter As ValueFormatterDelegate

    ''' <summary>
    ''' The c. prefix is the query's alias for the document; these paths point into its _INF section
    ''' rather than the _DAT section that FullPath targets.
    ''' </summary>
    Private Const DEFPATH As String = "c._INF.DefinitionID"
    Private Const STATUSPATH As String = "c._INF.DocumentStatus"
    Private Const USERPATH As String = "c._INF.Stamp.UserID"

#End Region

#Region "Methods"

    ''' <summary>
    ''' A value flagged IsVal is emitted as it stands, while any other value becomes a quoted,
    ''' escaped literal, e.g. abc -&gt; "abc".
    ''' </summary>
    Private Function FormatValue(expr As MatchBase) As String
        If _ValueFormatter Is Nothing Then
            If expr.Options.HasFlag(MatchOptions.IsVal) Then
                Return expr.Value
            Else
                Return QuoteLiteral(expr.Value)
            End If
        Else
            Return _ValueFormatter(expr)
        End If

    End Function

    ' Has to do nothing, just return contents of brackets.
    Public Function Format(expr As Passthrough) As String Implements IExpressionFormatter.Format
        ' The text is inserted unescaped, and the outer parentheses keep its precedence separate
        ' when it is joined with AND or OR.
        Return InBrackets(expr.Value)
    End Function

    ''' <summary>
    ''' Each child formats itself through ToString(Me), which passes this formatter back, so nested
    ''' groups recurse through these Format overloads; an empty collection ends up as "()".
    ''' </summary>
    Private Function JoinSubStrings(expr As ExpressionCollectionBase, glue As String) As String
        Dim subs = From i In expr.Items
                   Select i.ToString(Me)
        Return String.Join(glue, subs)
    End Function

    Public Function Format(expr As Conjunction) As String Implements IExpressionFormatter.Format
        ' Two children a and b give "((a) AND (b))", since each child adds its own brackets.
        Return InBrackets(JoinSubStrings(expr, " AND "))
    End Function

    Public Function Format(expr As Disjunction) As String Implements IExpressionFormatter.Format
        Return InBrackets(JoinSubStrings(expr, " OR "))
    End Function

    Public Function Format(expr As MatchFull) As String Implements IExpressionFormatter.Format
        Return $"({FullPath(expr)} = {FormatValue(expr)})"
    End Function

    Public Function Format(expr As ContainsAny) As String Implements IExpressionFormatter.Format
        ' Value "x, y" on path Tags gives (ARRAY_CONTAINS(c._DAT.Tags._v,"x") OR
        ' ARRAY_CONTAINS(c._DAT.Tags._v,"y")).
        Return JoinValueList(expr, "ARRAY_CONTAINS({0},{1})", " OR ")

    End Function

    Public Function Format(expr As ContainsAll) As String Implements IExpressionFormatter.Format
        Return JoinValueList(expr, "ARRAY_CONTAINS({0},{1})", " AND ")
    End Function

    Public Function Format(expr As EqualsAny) As String Implements IExpressionFormatter.Format
        Return JoinValueList(expr, "{0} = {1}", " OR ")
    End Function

    Public Function Format(expr As StartsWith) As String Implements IExpressionFormatter.Format
        Return BinaryFunction(expr, "STARTSWITH")
    End Function

    Public Function Format(expr As EndsWith) As String Implements IExpressionFormatter.Format
        Return BinaryFunction(expr, "ENDSWITH")
    End Function

    Public Function Format(expr As Contains) As String Implements IExpressionFormatter.Format
        ' Uses ARRAY_CONTAINS, so this tests membership in an array, not a substring.
        Return BinaryFunction(expr, "ARRAY_CONTAINS")
    End Function

    Public Function Format(expr As IsEmpty) As String Implements IExpressionFormatter.Format
        Return UnaryFunction(expr, "IS_NULL")
    End Function
    Public Function Format(expr As MoreThan) As String Implements IExpressionFormatter.Format
        Return BinaryOperator(expr, ">")
    End Function

    Public Function Format(expr As LessThan) As String Implements IExpressionFormatter.Format
        Return BinaryOperator(expr, "<")
    End Function

    Public Function Format(expr As BeforeDate) As String Implements IExpressionFormatter.Format
        ' Date bounds are inclusive, and NewerThan below produces the same text as AfterDate.
        Return BinaryOperator(expr, "<=")
    End Function

    Public Function Format(expr As AfterDate) As String Implements IExpressionFormatter.Format
        Return BinaryOperator(expr, ">=")
    End Function

    Public Function Format(expr As NewerThan) As String Implements IExpressionFormatter.Format
        Return BinaryOperator(expr, ">=")
    End Function


    Public Function Format(expr As IsOwned) As String Implements IExpressionFormatter.Format
        ' Without an owner ID the filter can never match, so a constant FALSE is emitted;
        ' otherwise it is rewritten as a Contains on the same path with OwnerID as the value,
        ' keeping the IsVal option that decides quoting.
        If OwnerID = "" Then Return "FALSE"
        Dim containsExpr = New Contains With {.MatchType = MatchTypes.IsOwned,
                                                          .Options = expr.Options,
                                                          .Path = expr.Path,
                                                          .TextValue = OwnerID}
        Return Format(containsExpr)
    End Function

    Public Function Format(expr As MatchAlways) As String Implements IExpressionFormatter.Format
        Return "true"
    End Function

    Public Function Format(expr As MatchNever) As String Implements IExpressionFormatter.Format
        Return "false"
    End Function

    Public Function Format(expr As MatchDefinition) As String Implements IExpressionFormatter.Format
        ' "Order*Line" becomes STARTSWITH(c._INF.DefinitionID,"Order"): text after the first star
        ' is ignored and the prefix is always quoted, whatever the options.
        If expr.Value.Contains("*") Then
            ' Starts-with style search for composite definitions.
            Dim beforeStar = expr.Value.Split("*"c)(0)
            Return $"STARTSWITH({DEFPATH},{QuoteLiteral(beforeStar)})"
        Else
            Return $"({DEFPATH} = {FormatValue(expr)})"
        End If
    End Function

    Public Function Format(expr As IsCreatedByThisUser) As String Implements IExpressionFormatter.Format
        ' The expression's own value is ignored; the user ID comes from the shared CosmosDBBase
        ' stamp.
        Return $"({USERPATH} = {QuoteLiteral(CosmosDBBase.Stamp.UserID)})"
    End Function

    Public Function Format(expr As IsCreatedByUser) As String Implements IExpressionFormatter.Format
        Return $"({USERPATH} = {QuoteLiteral(expr.Value)})"
    End Function


    Public Function Format(expr As MatchDocumentStatus) As String Implements IExpressionFormatter.Format
        ' The status value is inserted unquoted, whatever the options.
        Return $"({STATUSPATH} = {expr.Value})"
    End Function


    Private Function JoinValueList(expr As MatchPathBase, subExpressionPattern As String, binaryOperator As String) As String
        Dim subExpressions = GetSubExpressions(expr, subExpressionPattern)
        Return InBrackets(String.Join(binaryOperator, subExpressions))
    End Function

    Private Function GetSubExpressions(expr As MatchPathBase, subExpressionPattern As String) As IEnumerable(Of String)
        ' Each comma-separated part becomes one sub-expression: {0} in the pattern receives the
        ' full path, and {1} the part, quoted unless IsVal is set.
        Dim parts = expr.Value.SplitAndTrim(",", False)
        Dim subExpressions = New List(Of String)
        For Each part In parts
            Dim formatted = part
            If Not expr.Options.HasFlag(MatchOptions.IsVal) Then
                formatted = QuoteLiteral(part)
            End If
            subExpressions.Add(String.Format(subExpressionPattern, FullPath(expr), formatted))
        Next
        Return subExpressions
    End Function

    Private Function FullPath(expr As MatchPathBase) As String
        ' DirectPath wins when present: "Name" -> c.Name; otherwise Path "Amount" ->
        ' c._DAT.Amount._v.
        If expr.DirectPath <> "" Then Return $"c.{expr.DirectPath}"
        Return $"c._DAT.{expr.Path}._v"
    End Function

    Private Function BinaryFunction(expr As MatchPathBase, functionName As String) As String
        Dim formattedValue = FormatValue(expr)
        Return $"{functionName}({FullPath(expr)},{formattedValue})"
    End Function

    Private Function UnaryFunction(expr As MatchPathBase, functionName As String) As String
        Return $"{functionName}({FullPath(expr)})"
    End Function

    Private Function BinaryOperator(expr As MatchPathBase, operatorSymbol As String) As String
        Dim formattedValue = FormatValue(expr)
        Return $"({FullPath(expr)} {operatorSymbol} {formattedValue})"
    End Function

    Private Function InBrackets(around As String) As String
        Return $"({around})"
    End Function

    Private Shared Function QuoteLiteral(value As String) As String
        ' Backslashes are escaped before quotes so the backslash added before a quote is not
        ' doubled, e.g. a"b\c -> "a\"b\\c"; Nothing gives an empty quoted literal.
        If value Is Nothing Then Return """"""
        Return """" & value.Replace("\", "\\").Replace("""", "\""") & """"
    End Function

    ''' <summary>
    ''' Shared by every formatter instance; it must be set before formatting IsOwned, or those
    ''' filters yield FALSE.
    ''' </summary>
    Public Shared Property OwnerID As String

    Public Function Format(expr As IsValid) As String Implements IExpressionFormatter.Format
        Return UnaryFunction(expr, "IS_DEFINED")
    End Function

    Public Function Format(expr As IsLike) As String Implements IExpressionFormatter.Format
        ' The value is passed as the regular expression, quoted unless IsVal is set.
        Return BinaryFunction(expr, "REGEXMATCH")
    End Function

#End Region

End Class
End Namespace
