/*
 * Reduces a date-time expression to its date portion per dialect, and every ExpressionValue method
 * delegates to the matching DeclareValue method. The result type differs: SQLite returns formatted
 * text rather than a date value.
 */
namespace TelreVio.Functions.DateTime
{
	public class DatePart : BaseFunction
	{
		public DatePart(Expressions.BaseExpression expr)
		{
			_parameters = new Expressions.BaseExpression[] { expr };
		}

		protected override string DeclareValueMSSQL()
		{
			// As FLOAT the time of day is the fractional part, so FLOOR drops it and the cast back
			// to DATETIME gives midnight of the same day.
			return string.Format("CAST(FLOOR(CAST({0} AS FLOAT))AS DATETIME)", ResolvedParams());
		}

		protected override string DeclareValueSQLite()
		{
			// This produces a day.month.year text string, not a date, so comparisons and sorting
			// on it are textual.
			return string.Format("strftime('%d.%m.%Y', {0})", ResolvedParams());
		}

		protected override string DeclareValueMSACCESS()
		{
			return string.Format("cdate(format({0},\"dd.mm.yyyy\"))", ResolvedParams());
		}

		protected override string DeclareValuePostgreSQL()
		{
			return string.Format("date_trunc('day', {0})", ResolvedParams());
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
