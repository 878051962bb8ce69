' Builds Cosmos DB SQL query text from reusable fragments. SnippetBase keeps the text after
' SELECT, a WHERE flag, an ORDER BY clause and a TOP count. Where, OrderBy and Top each return a
' changed copy, and ToString assembles the final statement. SmartSnippet adds status and timestamp
' filters on the _INF metadata. The shared fields of Snippets are prebuilt queries that callers
' extend; this works because extending copies the snippet rather than changing the shared
' instance.
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.Json
Imports Newtonsoft.Json

Public Class Snippets
    Friend Const Field_DBID As String = "id as DatabaseID"
    Friend Const Field_DOCID As String = "_INF.DocumentID"
    Friend Const Field_DEFID As String = "_INF.DefinitionID"
    Friend Const Field_DOCSTAT As String = "_INF.DocumentStatus"
    Friend Const Field_TIMESTAMP As String = "_INF.Timestamp as Timestamp"

    ''' <summary>
    ''' Each entry is a path under c, some with aliases, so results come back with flat property
    ''' names such as DocumentStatus and DefinitionID.
    ''' </summary>
    Friend Shared ReadOnly Identity_Fields As IEnumerable(Of String) = New String() {Field_DOCID,
                                                                                     Field_DBID,
                                                                                     Field_DOCSTAT & " as DocumentStatus",
                                                                                     Field_TIMESTAMP,
                                                                                     Field_DEFID & " as DefinitionID",
                                                                                     "_INF.DotNetType as DotNetType"}

    ''' <summary>
    ''' select ID, DatabaseID, State, DefinitionID of all documents in the collection.
    ''' </summary>
    Public Shared ReadOnly DocumentStates As SmartSnippet = New SmartSnippet(Identity_Fields).WhereStatus(DocumentStati.Current, DocumentStati.Trashed, DocumentStati.Archived)
    ''' <summary>
    ''' Built from a raw head string rather than a path list, so the c. prefixes, aliases and FROM c
    ''' are written out here.
    ''' </summary>
    Public Shared ReadOnly WatcherSnippet As SmartSnippet = New SmartSnippet($"c.{Field_TIMESTAMP}, c.{Field_DOCSTAT} as Status,c.{Field_DOCID} as ID,c.{Field_DBID},c.{Field_DEFID} as DefinitionID FROM c").WhereStatus(DocumentStati.Current, DocumentStati.Trashed, DocumentStati.Archived)
    Public Shared ReadOnly CurrentDatabaseIDs As SmartSnippet = New SmartSnippet(Identity_Fields).Current

    Public Shared ReadOnly SpecificObjectID As SmartSnippet = New SmartSnippet(Identity_Fields).Current

    Public Shared ReadOnly GetSpecificDocument As New SmartSnippet({"_DAT", "_INF", Field_DBID, Field_TIMESTAMP})
    Public Shared ReadOnly GetDocuments As SmartSnippet = New SmartSnippet({"_DAT", "_INF", Field_DBID, Field_TIMESTAMP}).Current
    Public Shared ReadOnly GetDocumentsCustom As New SmartSnippet({"_DAT", "_INF", Field_DBID, Field_TIMESTAMP})

    ''' <summary>
    ''' Keeps documents whose status number is above 1 and selects whole documents.
    ''' </summary>
    Public Shared ReadOnly AllButCurrent As SmartSnippet = New SmartSnippet({"*"}).Where("c._INF.DocumentStatus > 1")

    Public Shared Function GetSpecificDocumentValues(fields As IEnumerable(Of String)) As SmartSnippet
        ' _INF is appended to the requested fields. Unless fields is empty, the projection
        ' therefore has at least two paths and does not use the VALUE form. The result is limited
        ' to the first current document.
        Return New SmartSnippet(New List(Of String)(fields) From {"_INF"}).FirstCurrent()
    End Function

    Public MustInherit Class SnippetBase
        Private _CurrentSQL As String = ""
        Private _HasWhereClause As Boolean = False

        Private _OrderClause As String = ""

        Private _TopEntries As Integer = 0

        Public Sub New(sqlHead As String)
            _CurrentSQL = sqlHead
        End Sub

        Public Sub New(selectedPaths As IEnumerable(Of String))
            Me.New(SqlHeadFromPaths(selectedPaths))
        End Sub

        Public Sub New(selectedPaths As IEnumerable(Of String), whereClause As String)
            Me.New(selectedPaths)
            AddWhereClause(whereClause)
        End Sub


        Public Sub New(sqlHead As String, whereClause As String)
            Me.New(sqlHead)
            AddWhereClause(whereClause)
        End Sub


        ''' <summary>
        ''' Works on a clone, so the instance it is called on keeps its SQL. That instance is often
        ''' one of the shared fields above.
        ''' </summary>
        Public Function Where(whereClause As String) As SnippetBase
            Dim snip = Clone(Me)
            snip.AddWhereClause(whereClause)
            Return snip
        End Function
        ''' <summary>
        ''' whereClause is a String.Format pattern, so literal braces in it must be doubled.
        ''' </summary>
        Public Function Where(whereClause As String, ParamArray args() As Object) As SnippetBase
            Dim s = String.Format(whereClause, args)
            Return Where(s)
        End Function

        ''' <summary>
        ''' Replaces any earlier ORDER BY on the copy rather than adding to it.
        ''' </summary>
        Public Function OrderBy(orderClause As String) As SnippetBase
            Dim snip = Clone(Me)
            snip.AddOrderClause(orderClause)
            Return snip
        End Function

        ''' <summary>
        ''' Replaces any earlier TOP; zero or a negative value leaves TOP out of the SQL.
        ''' </summary>
        Public Function Top(n As Integer) As SnippetBase
            Dim snip = Clone(Me)
            snip.AddTopEntriesClause(n)
            Return snip
        End Function

        ''' <summary>
        ''' One path gives 'VALUE c.path FROM c'; {"a","b"} gives 'c.a,c.b FROM c'; an empty list
        ''' gives ' FROM c'.
        ''' </summary>
        Private Shared Function SqlHeadFromPaths(selectedPaths As IEnumerable(Of String)) As String
            Dim s As String = ""
            If selectedPaths.Count = 1 Then
                'CosmosDB requires VALUE for properties that can be resolved as non-objects
                s = $"VALUE c.{selectedPaths.First()}"
            Else
                For Each path In selectedPaths
                    If s = "" Then
                        s = $"c.{path}"
                    Else
                        s = $"{s},c.{path}"
                    End If
                Next
            End If
            s = $"{s} FROM c"
            Return s
        End Function
        Private Sub AddOrderClause(clause As String)
            _OrderClause = clause
        End Sub
        Private Sub AddTopEntriesClause(n As Integer)
            _TopEntries = n
        End Sub
        ''' <summary>
        ''' The first clause opens WHERE and later ones are ANDed. Each is wrapped in parentheses so
        ''' an OR inside a clause stays grouped: Where("x OR y").Where("z") gives ' WHERE (x OR y)
        ''' AND (z) '.
        ''' </summary>
        Private Sub AddWhereClause(clause As String)
            If _HasWhereClause Then
                _CurrentSQL = $"{_CurrentSQL} AND ({clause}) "
            Else
                _CurrentSQL = $"{_CurrentSQL} WHERE ({clause})"
                _HasWhereClause = True
            End If
        End Sub

        ''' <summary>
        ''' Copies only the SQL text and the WHERE flag; Clone copies ORDER BY and TOP afterwards.
        ''' </summary>
        Protected Sub New(oldSnippet As SnippetBase)
            _CurrentSQL = oldSnippet._CurrentSQL
            _HasWhereClause = oldSnippet._HasWhereClause
        End Sub

        Protected Function Clone(oldSnippet As SnippetBase) As SnippetBase
            Dim newSnippet = _Clone(oldSnippet)
            newSnippet._OrderClause = oldSnippet._OrderClause
            newSnippet._TopEntries = oldSnippet._TopEntries
            Return newSnippet
        End Function

        Protected MustOverride Function _Clone(oldSnippet As SnippetBase) As SnippetBase
        ''' <summary>
        ''' ORDER BY is appended after the WHERE text and TOP goes right after SELECT. For example,
        ''' New SmartSnippet({"a","b"}).Where("x").OrderBy("c.a").Top(5) yields SELECT TOP 5 c.a,c.b
        ''' FROM c WHERE (x) ORDER BY c.a.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim sql As String = _CurrentSQL
            If _OrderClause <> "" Then
                sql = $"{sql} ORDER BY {_OrderClause}"
            End If
            If _TopEntries > 0 Then
                sql = $"SELECT TOP {_TopEntries} {sql}"
            Else
                sql = $"SELECT {sql}"
            End If
            Return sql
        End Function
    End Class

    Public Class SmartSnippet : Inherits SnippetBase
        Public Sub New(sqlHead As String)
            MyBase.New(sqlHead)
        End Sub

        Public Sub New(selectedPaths As IEnumerable(Of String))
            MyBase.New(selectedPaths)
        End Sub

        Public Sub New(selectedPaths As IEnumerable(Of String), whereClause As String)
            MyBase.New(selectedPaths, whereClause)
        End Sub

        Public Sub New(sqlHead As String, whereClause As String)
            MyBase.New(sqlHead, whereClause)
        End Sub

        Public Sub New(oldSnippet As SnippetBase)
            MyBase.New(oldSnippet)
        End Sub

        ''' <summary>
        ''' Statuses are ORed and then wrapped by Where, so passing Current and Trashed adds one
        ''' clause holding two parenthesized comparisons. A single status argument resolves to the
        ''' overload below.
        ''' </summary>
        Public Function WhereStatus(ParamArray whatStatus() As DocumentStati) As SmartSnippet
            Dim statConds As New List(Of String)
            For Each stat In whatStatus
                statConds.Add($"(c._INF.DocumentStatus={CInt(stat)})")
            Next
            Return Where(String.Join(" OR ", statConds))
        End Function
        Public Function WhereStatus(whatStatus As DocumentStati) As SmartSnippet
            Return Where("c._INF.DocumentStatus={0}", CInt(whatStatus))
        End Function

        Public Function Current() As SmartSnippet
            Return WhereStatus(DocumentStati.Current)
        End Function

        ''' <summary>
        ''' Adds the current-status filter and limits the result to TOP 1.
        ''' </summary>
        Public Function FirstCurrent() As SmartSnippet
            Return Current.Top(1)
        End Function

        Public Function NewerThan(timestamp As Long) As SmartSnippet
            Return Where("c._INF.Timestamp > {0}", timestamp)
        End Function

        ''' <summary>
        ''' Builds the copy from Me rather than from oldSnippet. Every caller in SnippetBase passes
        ''' Me as oldSnippet, so the result is the same.
        ''' </summary>
        Protected Overrides Function _Clone(oldSnippet As SnippetBase) As SnippetBase
            Return New SmartSnippet(Me)
        End Function

    End Class
End Class
