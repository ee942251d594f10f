/*
 * Emits the smaller of two expressions, kept in constructor order as the first and second format
 * arguments. Each ExpressionValue method returns its DeclareValue text unchanged.
 */
using TelreVio.Enums;
using TelreVio.Expressions;

namespace TelreVio.Functions.Numeric
{
	public class Min : BaseFunction
	{
		public Min(BaseExpression expr1, BaseExpression expr2)
		{
			_parameters = new BaseExpression[] { expr1, expr2 };
		}

		protected override string DeclareValueMSSQL()
		{
			return string.Format("MIN({0},{1})", ResolvedParams());
		}

		protected override string DeclareValueSQLite()
		{
			return string.Format("MIN({0},{1})", ResolvedParams());
		}

		protected override string DeclareValueMSACCESS()
		{
			return string.Format("MIN({0},{1})", ResolvedParams());
		}

		protected override string DeclareValuePostgreSQL()
		{
			// PostgreSQL uses LEAST with the same argument order, while the other three dialects
			// emit a two-argument MIN.
			return string.Format("LEAST({0},{1})", ResolvedParams());
		}

		protected override string ExpressionValueMSSQL()
		{
			return DeclareValueMSSQL();
		}

		protected override string ExpressionValueSQLite()
		{
			return DeclareValueSQLite();
		}

		protected override string ExpressionValuePostgreSQL()
		{
			return DeclareValuePostgreSQL();
		}

		protected override string ExpressionValueMSACCESS()
		{
			return DeclareValueMSACCESS();
		}

	}
}
