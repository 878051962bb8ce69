' Turns a path string into a list of NodeBase steps. Parse runs the Syrenia lexer and parser from
' the valuePath rule, then walks the tree with a new PathListener. That listener's ExitNode adds
' one NodeBase for each node context, in the order the walker exits them. Each call gets its own
' listener, so no state carries over between parses.
Imports Antlr4.Runtime
Imports Antlr4.Runtime.Misc
Imports Antlr4.Runtime.Tree

Namespace Pathing
Public Class Parser

    Private Class PathListener
        Inherits SyreniaBaseListener

        ''' <summary>
        ''' Filled only by ExitNode; Parse returns this same list.
        ''' </summary>
        Public ReadOnly Property Nodes As New List(Of NodeBase)

        ''' <summary>
        ''' A GUID qualifier takes priority, and any quantifier next to it is not kept. A qualifier
        ''' with neither a GUID nor a quantifier is stored as the quantifier when it is an integer,
        ''' and is otherwise kept as the qualifier.
        ''' </summary>
        Public Overrides Sub ExitNode(<NotNull> context As SyreniaParser.NodeContext)
            Dim identifier = context.Identifier.GetText
            Dim o As NodeBase

            If context.qualifier IsNot Nothing Then
                If context.qualifier.qualifierExpression.GUID IsNot Nothing Then
                    ' The resulting step renders as the identifier followed by the GUID text in
                    ' braces, with no count.
                    o = New NodeBase(identifier, context.qualifier.qualifierExpression().GUID().GetText(), True)
                ElseIf context.quantifier IsNot Nothing Then
                    ' A range with one child is read as a single count. Otherwise its first two
                    ' numbers become the bounds, so numbers 2 and 5 give a low of 2 and a high of
                    ' 5.
                    If context.quantifier.range.ChildCount = 1 Then
                        ' Integer.Parse throws OverflowException for numbers beyond Integer range,
                        ' and the exception propagates out of Parse.
                        o = New NodeBase(identifier, context.qualifier.qualifierExpression().GetText(),
                                 Integer.Parse(context.quantifier.range().INT_NUMBER(0).GetText))
                    Else
                        o = New NodeBase(identifier, context.qualifier.qualifierExpression().GetText(),
                                 Integer.Parse(context.quantifier.range().INT_NUMBER(0).GetText),
                                 Integer.Parse(context.quantifier.range().INT_NUMBER(1).GetText))
                    End If
                Else
                    ' A numeric qualifier is stored as its numeric value; other text is kept as the qualifier.
                    Dim qualifierText = context.qualifier.qualifierExpression().GetText()
                    Dim qualifierNumber As Integer
                    If Integer.TryParse(qualifierText, qualifierNumber) Then
                        ' A qualifier text of 7 therefore gives a counted step that renders as
                        ' identifier#7, with no braces.
                        o = New NodeBase(identifier, qualifierNumber)
                    Else
                        o = New NodeBase(identifier, qualifierText, False)
                    End If
                End If
            Else
                If context.quantifier IsNot Nothing Then
                    If context.quantifier.range.ChildCount = 1 Then
                        ' Same single-count or range split as above, but without a qualifier.
                        o = New NodeBase(identifier, Integer.Parse(context.quantifier.range.INT_NUMBER(0).GetText))
                    Else
                        o = New NodeBase(identifier, Integer.Parse(context.quantifier.range.INT_NUMBER(0).GetText),
                                         Integer.Parse(context.quantifier.range.INT_NUMBER(1).GetText))
                    End If
                Else
                    o = New NodeBase(identifier)
                End If
            End If

            Nodes.Add(o)
        End Sub
    End Class

    Public Shared Function Parse(path As String) As IEnumerable(Of NodeBase)
        Dim lexer As New SyreniaLexer(CharStreams.fromstring(path$))
        Dim tokens As New CommonTokenStream(lexer)

        ' BuildParseTree keeps the child contexts on the result, so the walker can reach each
        ' node.
        Dim pathParser As New SyreniaParser(tokens) With {.BuildParseTree = True}
        Dim tree = pathParser.valuePath()
        Dim listener = New PathListener
        ParseTreeWalker.Default.Walk(listener, tree)

        Return listener.Nodes
    End Function


End Class
End Namespace
