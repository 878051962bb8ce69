' Builds the text of a WHERE condition for a SQL-like document query from a tree of expression
' objects. SearchTerm renders one property comparison. AtomicConjunction and AtomicDisjunction
' join terms with AND or OR, and Disjunction and DNF join whole sub-expressions with OR. Each
' node's ToString wraps its children's ToString in parentheses, and a node's DefinitionID ANDs a
' definition ID check onto each child. DNF can also swap its terms for a custom clause and append
' allowed definition IDs.
Namespace Searching
Public MustInherit Class SearchExpressionBase
	''' <summary>
	''' Created lazily on first access, so PrimaryTerms and SecondaryTerms, including through
	''' IsEmpty, never return Nothing.
	''' </summary>
	Private _PrimaryTerms As List(Of SearchExpressionBase)
	Friend ReadOnly Property PrimaryTerms As List(Of SearchExpressionBase)
		Get
			If _PrimaryTerms Is Nothing Then _PrimaryTerms = New List(Of SearchExpressionBase)
			Return _PrimaryTerms
		End Get
	End Property

	Private _SecondaryTerms As List(Of SearchTerm)
	Friend ReadOnly Property SecondaryTerms As List(Of SearchTerm)
		Get
			If _SecondaryTerms Is Nothing Then _SecondaryTerms = New List(Of SearchTerm)
			Return _SecondaryTerms
		End Get
	End Property

	''' <summary>
	''' Disjunction and DNF use this to skip children with no terms, which would otherwise render as
	''' an empty pair of parentheses.
	''' </summary>
	Public ReadOnly Property IsEmpty As Boolean
		Get
			Return SecondaryTerms.Count = 0 AndAlso PrimaryTerms.Count = 0
		End Get
	End Property

	Public DefinitionID As String
End Class

Public Class CustomSearchExpression
	Inherits SearchExpressionBase

	Private _Condition As String
	Public Sub New(ByVal condition As String)
		' An empty or Nothing condition becomes "true", so the rendered clause stays a valid
		' boolean expression.
		If condition = "" Then
			_Condition = "true"
		Else
			_Condition = condition
		End If
	End Sub

	Public Overrides Function ToString() As String
		If DefinitionID = "" Then
			Return _Condition
		Else
			' Backslashes are doubled before quotes are escaped, because the reverse order would
			' also double the backslash just added before each quote. A DefinitionID of a"b
			' becomes the literal "a\"b".
			Return $"(({_Condition}) AND (c.{DNF.DefinitionIDPath} = ""{DefinitionID.Replace("\", "\\").Replace("""", "\""")}"") )"
		End If
	End Function
End Class

Public Class AtomicDisjunction
	Inherits SearchExpressionBase
	Public Overloads Sub [OrElse](ByVal exp As SearchTerm)
		SecondaryTerms.Add(exp)
	End Sub

	Public Overrides Function ToString() As String
		Dim terms As New List(Of String)
		For Each t In SecondaryTerms
			terms.Add($"({t.ToString()})")
		Next
		Return String.Join(" OR ", terms.ToArray())
	End Function
End Class

Public Class AtomicConjunction
	Inherits SearchExpressionBase
	Public Overloads Sub [AndAlso](ByVal exp As SearchTerm)
		SecondaryTerms.Add(exp)
	End Sub

	Public Overrides Function ToString() As String
		Dim terms As New List(Of String)
		For Each t In SecondaryTerms
			terms.Add($"({t.ToString()})")
		Next
		Return String.Join(" AND ", terms.ToArray())
	End Function

End Class

Public Class Disjunction
	Inherits SearchExpressionBase
	Public Overloads Sub [OrElse](ByVal exp As SearchExpressionBase)
		If Not exp.IsEmpty Then PrimaryTerms.Add(exp)
	End Sub

	Public Overrides Function ToString() As String
		Dim terms As New List(Of String)
		For Each t In PrimaryTerms
			If DefinitionID = "" Then
				terms.Add($"({t.ToString()})")
			Else
				terms.Add($"(({t.ToString()}) AND (c.{DNF.DefinitionIDPath} = ""{DefinitionID.Replace("\", "\\").Replace("""", "\""")}"") )")
			End If
		Next
		Return String.Join(" OR ", terms.ToArray())
	End Function

End Class

Public Class DNF
	Inherits SearchExpressionBase
	Public Sub New(ByVal definitions As String)
		' The text is split on commas without trimming, so "A, B" keeps the leading space in " B".
		' The parameterless constructor leaves RestrictToDefinitions as Nothing, which turns the
		' ID filter in ToString off.
		RestrictToDefinitions = definitions.Split(",")
	End Sub
	Public Sub New(ByVal definitions As String, ByVal customWhereClause As String)
		RestrictToDefinitions = definitions.Split(",")
		_CustomWhereClause = customWhereClause
	End Sub
	Public Sub New()
		MyBase.New()
	End Sub


	Public Overloads Sub [OrElse](ByVal exp As AtomicConjunction)
		If Not exp.IsEmpty Then PrimaryTerms.Add(exp)
	End Sub

	Private _CustomWhereClause As String

	Public Const DefinitionIDPath As String = "_INF.DefinitionID"

	Public Property RestrictToDefinitions As IEnumerable(Of String)

	Public Overrides Function ToString() As String
		Dim terms As New List(Of String)
		Dim sql As String = ""

		' A non-empty custom clause replaces the conjunction terms entirely, but the definition
		' restriction below is still ANDed onto it.
		If _CustomWhereClause <> "" Then
			sql = _CustomWhereClause
		ElseIf PrimaryTerms.Count > 0 Then
			' The DNF OrElse overload adds only AtomicConjunction entries, which matches this
			' typed loop variable.
			For Each c As AtomicConjunction In PrimaryTerms
				If DefinitionID = "" Then
					terms.Add($"({c.ToString()})")
				Else
					terms.Add($"(({c.ToString()}) AND (c.{DefinitionIDPath} = ""{DefinitionID.Replace("\", "\\").Replace("""", "\""")}"") )")
				End If
			Next
			sql = String.Join(" OR ", terms.ToArray())
		End If

		' With definitions "A,B" and sql "x", the result is (x) AND ((c._INF.DefinitionID = 'A')
		' OR (c._INF.DefinitionID = 'B')). This part uses single quotes, so ' is escaped here
		' instead of ".
		If RestrictToDefinitions IsNot Nothing Then
			Dim defSql As New List(Of String)
			For Each d In RestrictToDefinitions
				defSql.Add($"(c._INF.DefinitionID = '{d.Replace("\", "\\").Replace("'", "\'")}')")
			Next
			Dim definitions = String.Join(" OR ", defSql.ToArray())
			If sql <> "" Then
				sql = $"({sql}) AND ({definitions})"
			Else
				sql = definitions
			End If
		End If

		Return sql
	End Function
End Class

Public Class SearchTerm
	Public PropertyPath As String
	Public SearchValue As String
	Public MatchType As MatchTypes = MatchTypes.BeginsWithMatch
	Public PreserveCase As Boolean = False

	Public Enum MatchTypes
		EqualMatch = 0
		BeginsWithMatch = 1
	End Enum

	''' <summary>
	''' True by default, which makes FullTerm compare the property's _v member. False compares the
	''' property itself.
	''' </summary>
	Private _AddValueQualifier As Boolean

	Public Sub New(Optional ByVal addValueQualifier As Boolean = True)
		_AddValueQualifier = addValueQualifier
	End Sub

	Private Function FullTerm() As String
		If _AddValueQualifier Then
			Return $"c._DAT.{PropertyPath}._v"
		Else
			Return $"c._DAT.{PropertyPath}"
		End If
	End Function

	Private Function EscapedValue() As String
		If SearchValue Is Nothing Then Return SearchValue
		Return SearchValue.Replace("\", "\\").Replace("""", "\""")
	End Function

	''' <summary>
	''' With PropertyPath Name, SearchValue Jo and the default settings, this gives
	''' STARTSWITH(LOWER(c._DAT.Name._v),LOWER("Jo")). Without PreserveCase both sides are lowered,
	''' so the match ignores case.
	''' </summary>
	Public Overrides Function ToString() As String
		If MatchType = MatchTypes.EqualMatch Then
			If PreserveCase Then
				Return $"{FullTerm()} = ""{EscapedValue()}"""
			Else
				Return $"LOWER({FullTerm()}) = LOWER(""{EscapedValue()}"")"
			End If
		ElseIf MatchType = MatchTypes.BeginsWithMatch Then
			If PreserveCase Then
				Return $"STARTSWITH({FullTerm()},""{EscapedValue()}"")"
			Else
				Return $"STARTSWITH(LOWER({FullTerm()}),LOWER(""{EscapedValue()}""))"
			End If
		Else
			Throw New Common.Utilities.FrameworkException("Could not build SQL for SearchTerm")
		End If

	End Function

End Class
End Namespace
