/*
 * Builds a decimal conversion for four SQL dialects. Both constructors store the value, scale and
 * precision as three expressions. Every ExpressionValue method returns its matching DeclareValue
 * text, so an inline expression and a declared value render identically.
 */
namespace TelreVio.Functions.Convert
{
	public class CDecimal : BaseFunction
	{
		public CDecimal(Expressions.BaseExpression expr, int scale, int precision)
		{
			// The int overload wraps scale and precision in Values.Numeric so all three slots are
			// expressions. If they render as x, 18 and 2, SQL Server and PostgreSQL get CAST(x AS
			// DECIMAL(18,2)).
			_parameters = new Expressions.BaseExpression[]
				{ 
					expr,
					new Values.Numeric(scale),
					new Values.Numeric(precision)
				};
		}

		public CDecimal(Expressions.BaseExpression expr, Expressions.BaseExpression scale, Expressions.BaseExpression precision)
		{
			_parameters = new Expressions.BaseExpression[]
				{ expr, scale, precision };
		}

		protected override string DeclareValueMSSQL()
		{
			return string.Format("CAST({0} AS DECIMAL({1},{2}))", ResolvedParams());
		}

		protected override string DeclareValueSQLite()
		{
			// Only the third slot is used here, as the ROUND digit count, and the Access form does
			// the same. The second slot never appears in the SQLite or Access text.
			return string.Format("ROUND(CAST({0} AS NUMERIC),{2})", ResolvedParams());
		}

		protected override string DeclareValueMSACCESS()
		{
			return string.Format("Round(CDec({0}),{2})", ResolvedParams());
		}

		protected override string DeclareValuePostgreSQL()
		{
			return string.Format("CAST({0} AS DECIMAL({1},{2}))", ResolvedParams());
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
