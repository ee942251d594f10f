/*
 * Extracts the minute from a date-time expression for each dialect. Each ExpressionValue method
 * returns its DeclareValue text unchanged.
 */
namespace TelreVio.Functions.DateTime
{
	public class Minute : BaseFunction
	{
		public Minute(Expressions.BaseExpression expr)
		{
			_parameters = new Expressions.BaseExpression[] { expr };
		}
		
		protected override string DeclareValueMSSQL()
		{
			// mi is the minute abbreviation; mm would select the month, as the Month function
			// uses.
			return string.Format("DATEPART(mi, {0})", ResolvedParams());
		}
		
		protected override string DeclareValueSQLite()
		{
			// %M is minutes as two-digit text; lowercase %m would give the month instead.
			return string.Format("strftime('%M', {0})", ResolvedParams());
		}

		protected override string DeclareValueMSACCESS()
		{
			return string.Format("Minute({0})", ResolvedParams());
		}
		
		protected override string DeclareValuePostgreSQL()
		{
			return string.Format("date_part('minute', {0})", ResolvedParams());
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
