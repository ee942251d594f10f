/*
 * Converts an expression toward a GUID for each dialect. Only SQL Server gets a real
 * UNIQUEIDENTIFIER cast; SQLite, PostgreSQL and Access yield text. Each ExpressionValue method
 * returns the same string as its DeclareValue counterpart.
 */
namespace TelreVio.Functions.Convert
{
	public class CGuid : BaseFunction
	{
		public CGuid(Expressions.BaseExpression expr)
		{
			_parameters = new Expressions.BaseExpression[] { expr };
		}
		
		protected override string DeclareValueMSSQL()
		{
			// The value is upper-cased before the cast, so it must be a string form that SQL
			// Server can parse as a GUID, or the cast fails at query time.
			return string.Format("CAST(UPPER({0}) as UNIQUEIDENTIFIER)", ResolvedParams());
		}

		protected override string DeclareValueSQLite()
		{
			return string.Format("CAST({0} AS TEXT)", ResolvedParams());
		}

		protected override string DeclareValueMSACCESS()
		{
			return string.Format("CStr({0})", ResolvedParams());
		}
		
		protected override string DeclareValuePostgreSQL()
		{
			return string.Format("CAST({0} AS TEXT)", ResolvedParams());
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
