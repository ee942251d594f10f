/*
 * Extracts the hour from a date-time expression for each dialect. Each ExpressionValue method
 * returns its DeclareValue text unchanged.
 */
namespace TelreVio.Functions.DateTime
{
	public class Hour : BaseFunction
	{
		public Hour(Expressions.BaseExpression expr)
		{
			_parameters = new Expressions.BaseExpression[] { expr };
		}
		
		protected override string DeclareValueMSSQL()
		{
			// hh selects the hour on a 24-hour clock, 0 to 23.
			return string.Format("DATEPART(hh, {0})", ResolvedParams());
		}
		
		protected override string DeclareValueSQLite()
		{
			// %H yields two-digit text from '00' to '23', not a number as the other dialects
			// return.
			return string.Format("strftime('%H', {0})", ResolvedParams());
		}

		protected override string DeclareValueMSACCESS()
		{
			return string.Format("Hour({0})", ResolvedParams());
		}
		
		protected override string DeclareValuePostgreSQL()
		{
			return string.Format("date_part('hour', {0})", ResolvedParams());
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
