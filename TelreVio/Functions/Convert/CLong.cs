namespace TelreVio.Functions.Convert
{
	/// <summary>
	/// Emits a 64-bit integer conversion. SQL Server and PostgreSQL cast to BIGINT, Access uses CLng,
	/// and SQLite casts to INTEGER (64-bit there).
	/// </summary>
	public class CLong : BaseFunction
	{
		public CLong(Expressions.BaseExpression expr)
		{
			_parameters = new Expressions.BaseExpression[] { expr };
		}
		
		protected override string DeclareValueMSSQL()
		{
			// Edits to one engine's cast type do not carry over to the others, because each
			// override builds its own text.
			return string.Format("CAST({0} AS BIGINT)", ResolvedParams());
		}

		protected override string DeclareValueSQLite()
		{
			return string.Format("CAST({0} AS INTEGER)", ResolvedParams());
		}

		protected override string DeclareValueMSACCESS()
		{
			return string.Format("CLng({0})", ResolvedParams());
		}
		
		protected override string DeclareValuePostgreSQL()
		{
			return string.Format("CAST({0} AS BIGINT)", ResolvedParams());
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
