' Bit flags that combine with Or; for example, RespectCase Or IsVal is 5.
Imports System.Xml.Serialization

Namespace Expressions
<Flags()>
Public Enum MatchOptions
    None = 0
    RespectCase = 1 << 0
    NoWhitespacetrimming = 1 << 1
    IsVal = 1 << 2
    MatchAnyFromList = 1 << 3
    MatchAllFromList = 1 << 4
End Enum
End Namespace
