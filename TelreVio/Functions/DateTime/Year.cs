/*
 * Extracts the year from a date expression for each dialect. Each ExpressionValue method returns
 * its DeclareValue text unchanged.
 */
namespace TelreVio.Functions.DateTime
{
	public class Year : BaseFunction
	{
		public Year(Expressions.BaseExpression expr)
		{
			_parameters = new Expressions.BaseExpression[] { expr };
		}
		
		protected override string DeclareValueMSSQL()
		{
			// yy is the year abbreviation and still returns the full four-digit year, not two
			// digits.
			return string.Format("DATEPART(yy, {0})", ResolvedParams());
		}
		
		protected override string DeclareValueSQLite()
		{
			// %Y gives the year as four-digit text rather than a number.
			return string.Format("strftime('%Y', {0})", ResolvedParams());
		}

		protected override string DeclareValueMSACCESS()
		{
			return string.Format("Year({0})", ResolvedParams());
		}

		protected override string DeclareValuePostgreSQL()
		{
			return string.Format("date_part('year', {0})", ResolvedParams());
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
