namespace TelreVio.Functions.Text
{
    /// <summary>
    /// Gibt einen Character-Ausdruck nach dem Entfernen von Leerzeichen am Anfang zurück.
    /// <br />SQLite(?)
    /// <br />MS-SQL (Transact SQL)
    /// </summary>
    public class LTrim : BaseFunction
    {
        /// <summary>
        /// Gibt einen Character-Ausdruck nach dem Entfernen von Leerzeichen am Anfang zurück.
        /// <br />SQLite(?)
        /// <br />MS-SQL (Transact SQL)
        /// </summary>
        /// <param name="expression">Der zu änderneden Character-Ausdruck</param>
        public LTrim(TelreVio.Expressions.BaseExpression expression)
        {
            // Single parameter rendered by ResolvedParams.
            _parameters = new Expressions.BaseExpression[] {expression};
        }


        protected override string DeclareValueMSSQL()
        {
            // LTRIM takes the same form in all four dialects.
            return string.Format("LTRIM({0})", ResolvedParams());
        }

        protected override string DeclareValueSQLite()
        {
            return string.Format("LTRIM({0})", ResolvedParams());
        }

        protected override string DeclareValueMSACCESS()
        {
            return DeclareValueMSSQL();
        }

        protected override string DeclareValuePostgreSQL()
        {
            return string.Format("LTRIM({0})", ResolvedParams());
        }



        protected override string ExpressionValueMSSQL()
        {
            return DeclareValueMSSQL();
        }

        protected override string ExpressionValueSQLite()
        {
            // Reuses the SQL Server form, which matches the SQLite text.
            return ExpressionValueMSSQL();
        }

        protected override string ExpressionValueMSACCESS()
        {
            return ExpressionValueMSSQL();
        }

        protected override string ExpressionValuePostgreSQL()
        {
            return DeclareValuePostgreSQL();
        }
    }
}
