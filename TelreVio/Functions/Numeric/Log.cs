/*
 * Emits a logarithm call; the double overload wraps the number in Values.Numeric. Every dialect
 * produces LOG around the single argument, Access reuses the SQL Server form, and each
 * ExpressionValue method reuses its DeclareValue method.
 */
using TelreVio.Enums;
using TelreVio.Expressions;

namespace TelreVio.Functions.Numeric
{
	public class Log : BaseFunction
	{
		public Log(double value)
		{
			_parameters = new BaseExpression[] { new Values.Numeric(value) };
		}


		public Log(BaseExpression expression)
		{
			_parameters = new BaseExpression[] { expression };
		}

		protected override string DeclareValueMSSQL()
		{
			return string.Format("LOG({0})", ResolvedParams());
		}
		protected override string DeclareValueSQLite()
		{
			return string.Format("LOG({0})", ResolvedParams());
		}
		protected override string DeclareValueMSACCESS()
		{
			// Access gets exactly the SQL Server text, so any change to DeclareValueMSSQL also
			// changes the Access output.
			return DeclareValueMSSQL();
		}
		protected override string DeclareValuePostgreSQL()
		{
			return string.Format("LOG({0})", ResolvedParams());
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
