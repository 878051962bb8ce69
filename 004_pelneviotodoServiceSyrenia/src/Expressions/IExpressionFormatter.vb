' Visitor contract with one Format overload for each expression node type. Nodes call
' formatter.Format(Me) from _Format, so the compile-time type of Me selects the overload, and each
' implementation must render every node kind.
Namespace Expressions
Public Interface IExpressionFormatter

    ''' <summary>
    ''' A new node type needs its own overload here. Without one, its Format(Me) call binds to an
    ''' overload for a base type, or does not compile if no such overload exists.
    ''' </summary>
    Function Format(expr As MatchFull) As String

    Function Format(expr As Conjunction) As String

    Function Format(expr As Disjunction) As String

    Function Format(expr As MatchDefinition) As String
    Function Format(expr As IsCreatedByThisUser) As String
    Function Format(expr As IsCreatedByUser) As String
    Function Format(expr As StartsWith) As String
    Function Format(expr As EndsWith) As String
    Function Format(matchDocumentStatus As MatchDocumentStatus) As String
    Function Format(expr As IsEmpty) As String
    Function Format(expr As IsValid) As String
    Function Format(expr As MoreThan) As String
    Function Format(beforeDate As BeforeDate) As String
    Function Format(expr As LessThan) As String
    Function Format(expr As IsLike) As String
    Function Format(expr As IsOwned) As String
    Function Format(expr As Contains) As String
    Function Format(expr As MatchAlways) As String
    Function Format(afterDate As AfterDate) As String
    Function Format(expr As MatchNever) As String
    Function Format(newerThan As NewerThan) As String
    Function Format(expr As Passthrough) As String
    Function Format(expr As EqualsAny) As String
    Function Format(expr As ContainsAny) As String
    Function Format(expr As ContainsAll) As String

End Interface
End Namespace
