namespace TelreVio.Functions.Numeric
{
    /// <summary>
    /// Gibt den Absolutwert des angegebenen numerischen Ausdrucks zurück.
    /// <br />SQLite
    /// <br />MS-SQL (Transact SQL)
    /// </summary>
    public class Abs : BaseFunction
    {
        /// <summary>
        /// Gibt den Absolutwert des angegebenen numerischen Ausdrucks zurück.
        /// <br />SQLite
        /// <br />MS-SQL (Transact SQL)
        /// </summary>
        /// <param name="expression">Ein Numerischer Wert</param>
        public Abs(TelreVio.Expressions.BaseExpression expression)
        {
            // Stored as the single parameter that ResolvedParams renders into the brackets.
            _parameters = new Expressions.BaseExpression[] {expression};
        }


        protected override string DeclareValueMSSQL()
        {
            // ABS is the same in every dialect.
            return string.Format("ABS({0})", ResolvedParams());
        }

        protected override string DeclareValueSQLite()
        {
            return string.Format("ABS({0})", ResolvedParams());
        }

        protected override string DeclareValueMSACCESS()
        {
            return DeclareValueMSSQL();
        }

        protected override string DeclareValuePostgreSQL()
        {
            return string.Format("ABS({0})", ResolvedParams());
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
