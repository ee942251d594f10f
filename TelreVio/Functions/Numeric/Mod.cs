/*
 * Emits a remainder with the % operator in all dialects; the int overload wraps the divisor in
 * Values.Numeric. Access's declare form and the non-SQL Server ExpressionValue methods route
 * through the SQL Server methods, so those outputs all come from DeclareValueMSSQL.
 */
using TelreVio.Enums;
using TelreVio.Expressions;

namespace TelreVio.Functions.Numeric
{
	public class Mod : BaseFunction
	{
		public Mod(BaseExpression expression, int mod)
		{
			_parameters = new BaseExpression[] { expression, new Values.Numeric(mod) };
		}

		public Mod(BaseExpression expression, BaseExpression mod)
		{
			_parameters = new BaseExpression[] { expression, mod };
		}

		protected override string DeclareValueMSSQL()
		{
			// The outer parentheses keep the remainder grouped when the text is embedded in a
			// larger expression; x with divisor 3 becomes (x % 3).
			return string.Format("({0} % {1})", ResolvedParams());
		}

		protected override string DeclareValueSQLite()
		{
			return string.Format("({0} % {1})", ResolvedParams());
		}

		protected override string DeclareValueMSACCESS()
		{
			return DeclareValueMSSQL();
		}

		protected override string DeclareValuePostgreSQL()
		{
			return string.Format("({0} % {1})", ResolvedParams());
		}

		protected override string ExpressionValueMSSQL()
		{
			return DeclareValueMSSQL();
		}

		protected override string ExpressionValueSQLite()
		{
			// This chains through ExpressionValueMSSQL rather than DeclareValueSQLite; as written,
			// both yield the same text.
			return ExpressionValueMSSQL();
		}

		protected override string ExpressionValueMSACCESS()
		{
			return ExpressionValueMSSQL();
		}
		
		protected override string ExpressionValuePostgreSQL()
		{
			return ExpressionValueMSSQL();
		}
	}
}
