namespace TelreVio.Functions.DateTime
{
	/// <summary>
	/// Emits the time-of-day portion of a date-time as text. The format differs between engines.
	/// </summary>
	public class TimePart : BaseFunction
	{
		public TimePart(Expressions.BaseExpression expr)
		{
			_parameters = new Expressions.BaseExpression[] { expr };
		}

		protected override string DeclareValueMSSQL()
		{
			// Style 0 renders a string such as 'Jan  1 2024  1:05PM' (varchar: no trailing blanks).
			// The last 7 characters keep the hour, minutes and AM/PM marker, but not the seconds.
			return string.Format("right(convert(varchar(20),{0},0),7)", ResolvedParams());
		}

		protected override string DeclareValueSQLite()
		{
			// This gives 24-hour text with seconds, such as '13:05:00'.
			return string.Format("strftime('%H:%M:%S', {0})", ResolvedParams());
		}

		protected override string DeclareValueMSACCESS()
		{
			return string.Format("cstr(format({0},\"HH:MM:SS\"))", ResolvedParams());
		}
		
		protected override string DeclareValuePostgreSQL()
		{
			return string.Format("CAST({0} AS TIME)", ResolvedParams());
		}
		/// <summary>
		/// The expression form reuses the declaration form for every engine.
		/// </summary>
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
