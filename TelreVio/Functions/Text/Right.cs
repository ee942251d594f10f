/*
 * Takes the trailing characters of a string expression per dialect. The int overload wraps the
 * count in Values.Numeric, and each ExpressionValue method reuses its DeclareValue text.
 */
namespace TelreVio.Functions.Text
{
	public class Right : BaseFunction
	{
		public Right(Expressions.BaseExpression expr1, int length)
		{
			_parameters = new Expressions.BaseExpression[]
				{
					expr1,
					new Values.Numeric(length)
				};
		}

		public Right(Expressions.BaseExpression expr1, Expressions.BaseExpression length)
		{
			_parameters = new Expressions.BaseExpression[]
				{ expr1, length };
		}

		protected override string DeclareValueMSSQL()
		{
			return string.Format("RIGHT({0},{1})", ResolvedParams());
		}

		protected override string DeclareValueSQLite()
		{
			// A negative start counts back from the end of the string. With n = 3, 'abcdef' starts
			// at its third-last character and returns 'def'; the count is emitted twice.
			return string.Format("substr({0},-{1},{1})", ResolvedParams());
		}

		protected override string DeclareValueMSACCESS()
		{
			return string.Format("RIGHT({0},{1})", ResolvedParams());
		}

		protected override string DeclareValuePostgreSQL()
		{
			// The source {0} is emitted twice, once for char_length. The start is length − n + 1;
			// for 'abcdef' and 3 that is 6 − 3 + 1 = 4, giving 'def'.
			return string.Format("substring({0} from char_length({0})-{1}+1)", ResolvedParams());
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
