namespace TelreVio.Functions.Aggregation
{
    /// <summary>
    /// Gibt den Wert der Summe aller Werte der gegebenen Gruppierung (Feldes) zurück.
    /// <br />SQLite
    /// <br />MS-SQL (Transact SQL)
    /// </summary>
    public class Sum : BaseFunction
    {
        /// <summary>
        /// Gibt den Wert der Summe aller Werte der gegebenen Gruppierung (Feldes) zurück.
        /// <br />SQLite
        /// <br />MS-SQL (Transact SQL)
        /// </summary>
        /// <param name="field">Der Feldname</param>
        public Sum(string field)
        {
            // The name is wrapped in a Field expression, so both constructors store one Field.
            _parameters = new Expressions.BaseExpression[] { new Expressions.Field(field) };
        }

        /// <summary>
        /// Gibt den Wert der Summe aller Werte der gegebenen Gruppierung (Feldes) zurück.
        /// <br />SQLite
        /// <br />MS-SQL (Transact SQL)
        /// </summary>
        /// <param name="expression">Die Feld Expression</param>
        public Sum(TelreVio.Expressions.Field expression)
        {
            _parameters = new Expressions.BaseExpression[] { expression };
        }


        protected override string DeclareValueMSSQL()
        {
            return string.Format("SUM({0})", ResolvedParams());
        }

        protected override string DeclareValueSQLite()
        {
            // SQLite TOTAL returns 0.0 for an empty or all-NULL group where SUM would return NULL,
            // and always gives a floating-point result.
            return string.Format("TOTAL({0})", ResolvedParams());
        }


        protected override string DeclareValueMSACCESS()
        {
            return DeclareValueMSSQL();
        }

        protected override string DeclareValuePostgreSQL()
        {
            // PostgreSQL and SQL Server use SUM, which gives NULL for an empty group.
            return string.Format("SUM({0})", ResolvedParams());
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
