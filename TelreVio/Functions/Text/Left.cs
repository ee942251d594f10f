/*
 * Takes the leading characters of a string expression per dialect. The int overload wraps the
 * count in Values.Numeric, and each ExpressionValue method reuses its DeclareValue text.
 */
namespace TelreVio.Functions.Text
{
	public class Left : BaseFunction
	{
		public Left(Expressions.BaseExpression expr1, int length)
		{
			_parameters = new Expressions.BaseExpression[]
				{ 
					expr1, 
					new Values.Numeric(length) 
				};
		}

		public Left(Expressions.BaseExpression expr1, Expressions.BaseExpression length)
		{
			_parameters = new Expressions.BaseExpression[]
				{ expr1, length };
		}

		protected override string DeclareValueMSSQL()
		{
			return string.Format("LEFT({0},{1})", ResolvedParams());
		}

		protected override string DeclareValueSQLite()
		{
			// SQLite substr is 1-based, so start 1 with length n keeps the first n characters;
			// 'abcdef' with 3 gives 'abc'.
			return string.Format("substr({0},1,{1})", ResolvedParams());
		}

		protected override string DeclareValueMSACCESS()
		{
			return string.Format("LEFT({0},{1})", ResolvedParams());
		}

		protected override string DeclareValuePostgreSQL()
		{
			// Standard SQL substring syntax, with the same 1-based start and character count as
			// the SQLite form.
			return string.Format("substring({0} from 1 for {1})", ResolvedParams());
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
