namespace TelreVio.Functions.Aggregation
{
    /// <summary>
    /// Gibt den Durchschnitt aller Werte der gegebenen Gruppierung (Feldes) zurück.
    /// <br />SQLite
    /// <br />MS-SQL (Transact SQL)
    /// </summary>
    public class Avg : BaseFunction
    {
        /// <summary>
        /// Gibt den Durchschnitt aller Werte der gegebenen Gruppierung (Feldes) zurück.
        /// <br />SQLite
        /// <br />MS-SQL (Transact SQL)
        /// </summary>
        /// <param name="field">Der Feldname</param>
        public Avg(string field)
        {
            // A plain name is wrapped in a Field expression, so both constructors end up with one
            // Field parameter.
            _parameters = new Expressions.BaseExpression[] { new Expressions.Field(field) };
        }

        /// <summary>
        /// Gibt den Durchschnitt aller Werte der gegebenen Gruppierung (Feldes) zurück.
        /// <br />SQLite
        /// <br />MS-SQL (Transact SQL)
        /// </summary>
        /// <param name="expression">Die Feld Expression</param>
        public Avg(TelreVio.Expressions.Field expression)
        {
            _parameters = new Expressions.BaseExpression[] { expression };
        }


        protected override string DeclareValueMSSQL()
        {
            // AVG takes the same form in all four dialects.
            return string.Format("AVG({0})", ResolvedParams());
        }

        protected override string DeclareValueSQLite()
        {
            return string.Format("AVG({0})", ResolvedParams());
        }


        protected override string DeclareValueMSACCESS()
        {
            return DeclareValueMSSQL();
        }

        protected override string DeclareValuePostgreSQL()
        {
            return string.Format("AVG({0})", ResolvedParams());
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
