/*
 * Extracts the day of the month from a date expression for each dialect. Each ExpressionValue
 * method returns the DeclareValue text unchanged.
 */
namespace TelreVio.Functions.DateTime
{
	public class Day : BaseFunction
	{
		public Day(Expressions.BaseExpression expr)
		{
			_parameters = new Expressions.BaseExpression[] { expr };
		}
		
		protected override string DeclareValueMSSQL()
		{
			// dd is the DATEPART abbreviation for day of month, so the result runs from 1 to 31.
			return string.Format("DATEPART(dd, {0})", ResolvedParams());
		}
		
		protected override string DeclareValueSQLite()
		{
			// strftime returns zero-padded text, '05' for the fifth day, while the other dialects
			// return a number.
			return string.Format("strftime('%d', {0})", ResolvedParams());
		}

		protected override string DeclareValueMSACCESS()
		{
			return string.Format("Day({0})", ResolvedParams());
		}

		protected override string DeclareValuePostgreSQL()
		{
			return string.Format("date_part('day', {0})", ResolvedParams());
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
