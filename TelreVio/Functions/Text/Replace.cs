/*
 * Emits REPLACE(source, search, replacement) with the same text for all four dialects. Each
 * ExpressionValue method returns its DeclareValue result.
 */
using TelreVio.Enums;
using TelreVio.Expressions;

namespace TelreVio.Functions.Text
{
	public class Replace : BaseFunction
	{
		public Replace(BaseExpression expr1, string expr2, string expr3)
		{
			// The string overload wraps the search and replacement strings in Values.Text, so they
			// render as text values rather than as field or expression references. The order is
			// source, search, replacement.
			_parameters = new BaseExpression[] { expr1, new Values.Text(expr2), new Values.Text(expr3) };
		}

		public Replace(BaseExpression expr1, BaseExpression expr2, BaseExpression expr3)
		{
			_parameters = new BaseExpression[] { expr1, expr2, expr3 };
		}
		protected override string DeclareValueMSSQL()
		{
			return string.Format("REPLACE({0},{1},{2})", ResolvedParams());
		}

		protected override string DeclareValueSQLite()
		{
			return string.Format("REPLACE({0},{1},{2})", ResolvedParams());
		}

		protected override string DeclareValueMSACCESS()
		{
			return string.Format("REPLACE({0},{1},{2})", ResolvedParams());
		}

		protected override string DeclareValuePostgreSQL()
		{
			return string.Format("REPLACE({0},{1},{2})", ResolvedParams());
		}
		protected override string ExpressionValueMSSQL()
		{
			return DeclareValueMSSQL();
		}

		protected override string ExpressionValueSQLite()
		{
			return DeclareValueSQLite();
		}

		protected override string ExpressionValueMSACCESS()
		{
			return DeclareValueMSACCESS();
		}
		protected override string ExpressionValuePostgreSQL()
		{
			return DeclareValuePostgreSQL();
		}
	}
}
