/*
 * Syrenia value paths, as read by 004's Pathing.Parser into NodeBase nodes.
 *
 *   customer.orders#2.name             node with a single index
 *   customer.orders#1-3                node with an index range (low-high)
 *   orders{3f2504e0-4f89-11d3-9a0c-0305e82c3301}   node picked by GUID
 *   orders{state='open' & total>10}#1  node with a filter qualifier and an index
 *
 * SyreniaLexer.cs, SyreniaParser.cs and SyreniaBaseListener.cs are generated from this file by
 * Debian's antlr4 4.7.2 (for Antlr4.Runtime.Standard 4.7.2) and committed; the build does not run ANTLR:
 *   antlr4 -Dlanguage=CSharp -package Syrenia.Parser -listener -no-visitor Syrenia.g4
 * The listener interface stays ISyreniaListener.cs (from ANTLR 4.7.1, same members): do not add the
 * generated SyreniaListener.cs, nor the .interp/.tokens files.
 */
grammar Syrenia;

// A malformed path is refused: the first syntax error throws ParseCanceledException instead of
// being reported to the console and recovered from.
@parser::members {
public override void NotifyErrorListeners(IToken offendingToken, string msg, RecognitionException e)
{
    throw new Antlr4.Runtime.Misc.ParseCanceledException("Syrenia path, position " + (offendingToken == null ? -1 : offendingToken.Column) + ": " + msg, e);
}
}

@lexer::members {
public override void NotifyListeners(LexerNoViableAltException e)
{
    throw new Antlr4.Runtime.Misc.ParseCanceledException("Syrenia path, position " + TokenStartColumn + ": unexpected character", e);
}
}

valuePath
    : path EOF
    ;

path
    : node ('.' node)*
    ;

node
    : Identifier qualifier? quantifier?
    ;

qualifier
    : '{' qualifierExpression '}'
    ;

quantifier
    : '#' range
    ;

qualifierExpression
    : GUID
    | filterExpression
    ;

filterExpression
    : '(' filterExpression ')'
    | filterExpression AND filterExpression
    | filterExpression OR filterExpression
    | atomicFilterExpression
    ;

atomicFilterExpression
    : expression (COMPARATOR expression)?
    ;

expression
    : Identifier
    | INT_NUMBER
    | STRING
    | GUID
    ;

range
    : INT_NUMBER ('-' INT_NUMBER)?
    ;

AND : '&' ;
OR : '|' ;
COMPARATOR : '=' | '!=' | '<' | '>' | '<=' | '>=' ;

GUID : HEX HEX HEX HEX HEX HEX HEX HEX '-' HEX HEX HEX HEX '-' HEX HEX HEX HEX '-' HEX HEX HEX HEX '-' HEX HEX HEX HEX HEX HEX HEX HEX HEX HEX HEX HEX ;
Identifier : [a-zA-Z_] [a-zA-Z0-9_]* ;
INT_NUMBER : [0-9]+ ;
STRING : '\'' ~['\r\n]* '\'' ;

WS : [ \t\r\n]+ -> skip ;

fragment HEX : [0-9a-fA-F] ;
