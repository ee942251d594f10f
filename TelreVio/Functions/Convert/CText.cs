/*
 * Converts an expression to text in four dialects. The value and a length are stored as two
 * expressions, with the int overload wrapping the length in Values.Numeric. Each ExpressionValue
 * method reuses its DeclareValue form.
 */
namespace TelreVio.Functions.Convert
{
	public class CText : BaseFunction
	{
		public CText(Expressions.BaseExpression expr, int length)
		{
			_parameters = new Expressions.BaseExpression[]
				{
					expr,
					new Values.Numeric(length)
				};
		}

		public CText(Expressions.BaseExpression expr, Expressions.BaseExpression length)
		{
			_parameters = new Expressions.BaseExpression[]
				{ expr, length };
		}

		protected override string DeclareValueMSSQL()
		{
			// The length slot is used only here, as the VARCHAR size; with x and 50 this yields
			// CAST(x AS VARCHAR(50)). The other dialects cast or convert with no length.
			return string.Format("CAST({0} AS VARCHAR({1}))", ResolvedParams());
		}

		protected override string DeclareValueSQLite()
		{
			return string.Format("CAST({0} AS TEXT)", ResolvedParams());
		}

		protected override string DeclareValueMSACCESS()
		{
			return string.Format("CStr({0})", ResolvedParams());
		}

		protected override string DeclareValuePostgreSQL()
		{
			return string.Format("CAST({0} AS TEXT)", ResolvedParams());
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
