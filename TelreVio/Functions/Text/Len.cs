/*
 * Emits the character length of a string expression per dialect. Access reuses the SQL Server LEN
 * text, and each ExpressionValue method returns its DeclareValue method's result.
 */
namespace TelreVio.Functions.Text
{
	public class Len : BaseFunction
	{
		public Len(Expressions.BaseExpression expression)
		{
			_parameters = new Expressions.BaseExpression[] { expression };
		}

		protected override string DeclareValueMSSQL()
		{
			// SQL Server's LEN excludes trailing blanks, while LENGTH in SQLite and PostgreSQL
			// counts them on text values; 'ab  ' gives 2 here and 4 there.
			return string.Format("LEN({0})", ResolvedParams());
		}

		protected override string DeclareValueSQLite()
		{
			return string.Format("LENGTH({0})", ResolvedParams());
		}

		protected override string DeclareValueMSACCESS()
		{
			return DeclareValueMSSQL();
		}

		protected override string DeclareValuePostgreSQL()
		{
			return string.Format("LENGTH({0})", ResolvedParams());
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
