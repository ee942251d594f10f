/*
 * Renders a rounding call, ROUND(value,digits), as SQL text for each supported dialect. Both
 * constructors store exactly two expressions in _parameters, value first and digits second, and
 * ResolvedParams supplies them to the {0} and {1} placeholders in that order.
 */
namespace TelreVio.Functions.Numeric
{
    public class Round : BaseFunction
    {
        public Round(TelreVio.Expressions.BaseExpression expression, int digits)
        {
            // The int is wrapped in Values.Numeric so that both constructors store only
            // expressions; Round(x, 2) stores x and Numeric(2), which renders as 2.
            _parameters = new Expressions.BaseExpression[] { expression, new Values.Numeric(digits) };
        }

        public Round(TelreVio.Expressions.BaseExpression expression, TelreVio.Expressions.BaseExpression digits)
        {
            _parameters = new Expressions.BaseExpression[] { expression, digits };
        }

        protected override string DeclareValueMSSQL()
        {
            return string.Format("ROUND({0},{1})", ResolvedParams());
        }

        protected override string DeclareValueSQLite()
        {
            return string.Format("ROUND({0},{1})", ResolvedParams());
        }

        protected override string DeclareValueMSACCESS()
        {
            return DeclareValueMSSQL();
        }

        protected override string DeclareValuePostgreSQL()
        {
            return string.Format("ROUND({0},{1})", ResolvedParams());
        }

        protected override string ExpressionValueMSSQL()
        {
            return DeclareValueMSSQL();
        }

        protected override string ExpressionValueSQLite()
        {
            // The SQLite, Access and PostgreSQL expression forms all route to ExpressionValueMSSQL
            // and then to DeclareValueMSSQL, so they use the MSSQL text, not their own
            // DeclareValue overrides.
            return ExpressionValueMSSQL();
        }

        protected override string ExpressionValueMSACCESS()
        {
            return ExpressionValueMSSQL();
        }

        protected override string ExpressionValuePostgreSQL()
        {
            return ExpressionValueMSSQL();
        }
    }
}
