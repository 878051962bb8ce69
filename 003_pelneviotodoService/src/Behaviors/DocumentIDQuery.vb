' Builds query text for behaviors. The abstract base supplies a Where attribute and optional URL
' or HTML encoding of the text a subclass produces, and DecodeQuery reverses that encoding. The ID
' query prefixes the where clause with a fixed select of document IDs. The full query returns its
' stored text unchanged.
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.collections
Imports pelnevio.Common.abstract
Imports System.Net

Namespace Behaviors
Public MustInherit Class QueryBase
    Inherits LabeledBehaviorBase

    <Xml.Serialization.XmlAttribute("Where")>
    Public Property WhereClause As String

    Public MustOverride Function _GetQuery() As String

    ''' <summary>
    ''' Plain mode, and any unlisted mode, returns the text exactly as built.
    ''' </summary>
    Public Function GetQuery(Optional escaped As EscapeModes = EscapeModes.Plain) As String
        Select Case escaped
            Case EscapeModes.URIEscaped
                Return WebUtility.UrlEncode(_GetQuery)
            Case EscapeModes.HTMLEscaped
                Return WebUtility.HtmlEncode(_GetQuery)
            Case Else
                Return _GetQuery()
        End Select
    End Function

    Public Shared Function DecodeQuery(query As String, escaped As EscapeModes) As String
        Select Case escaped
            Case EscapeModes.URIEscaped
                Return WebUtility.UrlDecode(query)
            Case EscapeModes.HTMLEscaped
                Return WebUtility.HtmlDecode(query)
            Case Else
                Return query
        End Select
    End Function

    Public Enum EscapeModes
        Plain
        URIEscaped
        HTMLEscaped
    End Enum

End Class

<Xml.Serialization.XmlType("IDQuery")>
Public Class DocumentIDQuery
    Inherits QueryBase

    <Xml.Serialization.XmlAttribute>
    Public TestProperty As String

    Const _HEAD As String = "SELECT VALUE c._INF.DocumentID FROM c WHERE "

    Public Overrides Function _GetQuery() As String
        ' The clause is appended after the trailing space with no checks, so an empty WhereClause
        ' leaves the statement ending in WHERE.
        Return _HEAD & WhereClause
    End Function
End Class

<Xml.Serialization.XmlType("FullQuery")>
Public Class FullQuery
    Inherits QueryBase


    <Xml.Serialization.XmlAttribute>
    Public Query As String

    Public Overrides Function _GetQuery() As String
        Return Query
    End Function
End Class
End Namespace
