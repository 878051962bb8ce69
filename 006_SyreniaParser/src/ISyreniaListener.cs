namespace Syrenia.Parser {

using System;
using Antlr4.Runtime;
using Antlr4.Runtime.Misc;
using IParseTreeListener = Antlr4.Runtime.Tree.IParseTreeListener;
using IToken = Antlr4.Runtime.IToken;

[System.CodeDom.Compiler.GeneratedCode("ANTLR", "4.7.1")]
[System.CLSCompliant(false)]
public interface ISyreniaListener : IParseTreeListener {
	/// <summary>
	/// Enter a parse tree produced by <see cref="SyreniaParser.valuePath"/>.
	/// </summary>
	/// <param name="context">The parse tree.</param>
	void EnterValuePath([NotNull] SyreniaParser.ValuePathContext context);
	/// <summary>
	/// Exit a parse tree produced by <see cref="SyreniaParser.valuePath"/>.
	/// </summary>
	/// <param name="context">The parse tree.</param>
	void ExitValuePath([NotNull] SyreniaParser.ValuePathContext context);
	/// <summary>
	/// Enter a parse tree produced by <see cref="SyreniaParser.path"/>.
	/// </summary>
	/// <param name="context">The parse tree.</param>
	void EnterPath([NotNull] SyreniaParser.PathContext context);
	/// <summary>
	/// Exit a parse tree produced by <see cref="SyreniaParser.path"/>.
	/// </summary>
	/// <param name="context">The parse tree.</param>
	void ExitPath([NotNull] SyreniaParser.PathContext context);
	/// <summary>
	/// Enter a parse tree produced by <see cref="SyreniaParser.node"/>.
	/// </summary>
	/// <param name="context">The parse tree.</param>
	void EnterNode([NotNull] SyreniaParser.NodeContext context);
	/// <summary>
	/// Exit a parse tree produced by <see cref="SyreniaParser.node"/>.
	/// </summary>
	/// <param name="context">The parse tree.</param>
	void ExitNode([NotNull] SyreniaParser.NodeContext context);
	/// <summary>
	/// Enter a parse tree produced by <see cref="SyreniaParser.qualifier"/>.
	/// </summary>
	/// <param name="context">The parse tree.</param>
	void EnterQualifier([NotNull] SyreniaParser.QualifierContext context);
	/// <summary>
	/// Exit a parse tree produced by <see cref="SyreniaParser.qualifier"/>.
	/// </summary>
	/// <param name="context">The parse tree.</param>
	void ExitQualifier([NotNull] SyreniaParser.QualifierContext context);
	/// <summary>
	/// Enter a parse tree produced by <see cref="SyreniaParser.quantifier"/>.
	/// </summary>
	/// <param name="context">The parse tree.</param>
	void EnterQuantifier([NotNull] SyreniaParser.QuantifierContext context);
	/// <summary>
	/// Exit a parse tree produced by <see cref="SyreniaParser.quantifier"/>.
	/// </summary>
	/// <param name="context">The parse tree.</param>
	void ExitQuantifier([NotNull] SyreniaParser.QuantifierContext context);
	/// <summary>
	/// Enter a parse tree produced by <see cref="SyreniaParser.qualifierExpression"/>.
	/// </summary>
	/// <param name="context">The parse tree.</param>
	void EnterQualifierExpression([NotNull] SyreniaParser.QualifierExpressionContext context);
	/// <summary>
	/// Exit a parse tree produced by <see cref="SyreniaParser.qualifierExpression"/>.
	/// </summary>
	/// <param name="context">The parse tree.</param>
	void ExitQualifierExpression([NotNull] SyreniaParser.QualifierExpressionContext context);
	/// <summary>
	/// Enter a parse tree produced by <see cref="SyreniaParser.filterExpression"/>.
	/// </summary>
	/// <param name="context">The parse tree.</param>
	void EnterFilterExpression([NotNull] SyreniaParser.FilterExpressionContext context);
	/// <summary>
	/// Exit a parse tree produced by <see cref="SyreniaParser.filterExpression"/>.
	/// </summary>
	/// <param name="context">The parse tree.</param>
	void ExitFilterExpression([NotNull] SyreniaParser.FilterExpressionContext context);
	/// <summary>
	/// Enter a parse tree produced by <see cref="SyreniaParser.atomicFilterExpression"/>.
	/// </summary>
	/// <param name="context">The parse tree.</param>
	void EnterAtomicFilterExpression([NotNull] SyreniaParser.AtomicFilterExpressionContext context);
	/// <summary>
	/// Exit a parse tree produced by <see cref="SyreniaParser.atomicFilterExpression"/>.
	/// </summary>
	/// <param name="context">The parse tree.</param>
	void ExitAtomicFilterExpression([NotNull] SyreniaParser.AtomicFilterExpressionContext context);
	/// <summary>
	/// Enter a parse tree produced by <see cref="SyreniaParser.expression"/>.
	/// </summary>
	/// <param name="context">The parse tree.</param>
	void EnterExpression([NotNull] SyreniaParser.ExpressionContext context);
	/// <summary>
	/// Exit a parse tree produced by <see cref="SyreniaParser.expression"/>.
	/// </summary>
	/// <param name="context">The parse tree.</param>
	void ExitExpression([NotNull] SyreniaParser.ExpressionContext context);
	/// <summary>
	/// Enter a parse tree produced by <see cref="SyreniaParser.range"/>.
	/// </summary>
	/// <param name="context">The parse tree.</param>
	void EnterRange([NotNull] SyreniaParser.RangeContext context);
	/// <summary>
	/// Exit a parse tree produced by <see cref="SyreniaParser.range"/>.
	/// </summary>
	/// <param name="context">The parse tree.</param>
	void ExitRange([NotNull] SyreniaParser.RangeContext context);
}
} // namespace Syrenia.Parser
