/*
 * Extracts the seconds from a date-time expression for each dialect. Each ExpressionValue method
 * returns its DeclareValue text unchanged.
 */
namespace TelreVio.Functions.DateTime
{
	public class Second : BaseFunction
	{
		public Second(Expressions.BaseExpression expr)
		{
			_parameters = new Expressions.BaseExpression[] { expr };
		}
		
		protected override string DeclareValueMSSQL()
		{
			// ss returns whole seconds, 0 to 59.
			return string.Format("DATEPART(ss, {0})", ResolvedParams());
		}
		
		protected override string DeclareValueSQLite()
		{
			return string.Format("strftime('%S', {0})", ResolvedParams());
		}

		protected override string DeclareValueMSACCESS()
		{
			return string.Format("Second({0})", ResolvedParams());
		}
		
		protected override string DeclareValuePostgreSQL()
		{
			// On a timestamp, date_part includes fractional seconds, so 12.5 can come back where
			// SQL Server's DATEPART returns 12.
			return string.Format("date_part('second', {0})", ResolvedParams());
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
