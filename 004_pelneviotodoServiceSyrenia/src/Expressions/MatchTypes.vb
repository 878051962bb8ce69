' The match kinds have no explicit values, so they number from Equals = 0 to ContainsAll = 16 in
' declaration order.
Imports System.Xml.Serialization

Namespace Expressions
Public Enum MatchTypes
    Equals
    StartsWith
    EndsWith
    Matches
    MoreThan
    LessThan
    IsEmpty
    IsValid
    Contains
    IsOwned
    BeforeDate
    AfterDate
    Age
    Passthrough
    EqualsAny
    ContainsAny
    ContainsAll
End Enum
End Namespace
