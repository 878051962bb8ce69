' Top of an expression tree that both matches objects and renders query text. It keeps one child
' in Items, reached through Expression, and matching defers to that child with a false fallback.
' Rendering uses RawQuery when it is set, otherwise the child's formatted text, and then fills
' placeholders from Parameters.
Imports System.Xml.Serialization
Imports Newtonsoft.Json

Namespace Expressions
<XmlRoot("Where")>
Public Class RootExpression
    Inherits ExpressionCollectionBase
    Implements IQueryGenerator

    Private Shared _MatchAll As RootExpression

    <XmlIgnore>
    Public ValueProvider As IValueProvider

    Public Shared ReadOnly Property MatchAll As RootExpression
        Get
            ' Built once on first read and held in a Shared field, so any change to it is seen by
            ' every caller of MatchAll.
            If _MatchAll Is Nothing Then _MatchAll = New RootExpression() With {
                    .Expression = New MatchAlways()
                }
            Return _MatchAll
        End Get
    End Property

    <XmlIgnore>
    Public Property Expression As ExpressionBase
        Get
            If Items.Count > 0 Then
                ' The parent link is set again on every read, so a child added to Items directly
                ' still points back here.
                Items(0).SetParent(Me)
                Return Items(0)
            Else
                Return Nothing
            End If
        End Get
        Set(value As ExpressionBase)
            ' Clearing first keeps exactly one child in Items.
            Items.Clear()
            Items.Add(value)
        End Set
    End Property

    Protected Friend Overrides Function GetValueProvider() As IValueProvider
        If ValueProvider IsNot Nothing Then Return ValueProvider
        Return DefaultValueProvider
    End Function

    Public Sub AddParameter(p As Object)
        ' The name uses the count before adding, so with two parameters present the new one is p2.
        GetValueProvider().AddParameter("p" & GetValueProvider().GetParameters.Count, p)
    End Sub

    <XmlAttribute>
    Public Property IsDynamic As Boolean = False

    Public Shared Function FromType(Of T)() As RootExpression
        Dim o As New RootExpression()
        Dim anyDefinition As New Disjunction()
        anyDefinition.Items.Add(New MatchDefinition() With {.TextValue = (GetType(T).FullName)})
        o.Expression = anyDefinition
        Return o
    End Function

    Public Shared Function FromDefinitions(definitions As String) As RootExpression
        ' An empty or Nothing string returns no expression at all, rather than one that matches
        ' nothing.
        If definitions = "" Then Return Nothing

        Dim o As New RootExpression()
        Try
            Dim rootdefinitions = definitions.Split(","c).ToList()
            ' Sorting makes the tree independent of input order: "B,A" and "A,B" both give [A, B].
            ' Entries are not trimmed, so " B" sorts before "A".
            rootdefinitions.Sort()

            Dim anyDefinition As New Disjunction()
            For Each t In rootdefinitions
                anyDefinition.Items.Add(New MatchDefinition() With {.TextValue = t})
            Next
            o.Expression = anyDefinition
        Catch ex As Exception
            Return Nothing
        End Try

        Return o
    End Function

    Protected Overrides Function _Match(subject As IBoolMatchable) _
        As Task(Of Boolean)
        Return Expression.MatchAsync(subject, FallbackResults.ReturnFalse)
    End Function

    Protected Overrides Function _Format(formatter As IExpressionFormatter) As String
        Dim o = RawQuery
        If o = "" Then o = Expression.ToString(formatter)
        ' Formatting runs only when parameters exist, so literal braces in a query without
        ' parameters are left as they are.
        If Parameters.Count > 0 Then o = String.Format(o, Parameters.ToArray)
        Return o
    End Function

    Public Function GetQuery() As String Implements IQueryGenerator.GetQuery
        ' An empty OrderBy leaves a trailing space that Trim removes: Prefix "", text "x" and
        ' Postfix "" give "x".
        Return (Prefix & ToString() & Postfix & " " & OrderBy).Trim()
    End Function

    Public Property RawQuery As String = ""

    <XmlElement("Select")>
    Public Property SelectExpression As String = "* FROM c"

    Public Property OrderBy As String = ""

    Public Property Postfix As String = "" Implements IQueryGenerator.Postfix
    Public Property Prefix As String = "" Implements IQueryGenerator.Prefix
End Class
End Namespace
