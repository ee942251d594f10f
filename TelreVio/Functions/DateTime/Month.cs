/*
 * Extracts the month number from a date expression for each dialect. Each ExpressionValue method
 * returns its DeclareValue text unchanged.
 */
namespace TelreVio.Functions.DateTime
{
	public class Month : BaseFunction
	{
		public Month(Expressions.BaseExpression expr)
		{
			_parameters = new Expressions.BaseExpression[] { expr };
		}
		
		protected override string DeclareValueMSSQL()
		{
			// mm selects the month, 1 to 12; the minute abbreviation is mi.
			return string.Format("DATEPART(mm, {0})", ResolvedParams());
		}
		
		protected override string DeclareValueSQLite()
		{
			// %m yields two-digit text from '01' to '12'; uppercase %M would give minutes.
			return string.Format("strftime('%m', {0})", ResolvedParams());
		}

		protected override string DeclareValueMSACCESS()
		{
			return string.Format("Month({0})", ResolvedParams());
		}
		
		protected override string DeclareValuePostgreSQL()
		{
			return string.Format("date_part('month', {0})", ResolvedParams());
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
