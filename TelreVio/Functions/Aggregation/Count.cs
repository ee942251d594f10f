namespace TelreVio.Functions.Aggregation
{
    /// <summary>
    /// Gibt die Anzahl der Einträge der gegebenen Gruppierung (Feldes) zurück.
    /// <br />SQLite
    /// <br />MS-SQL (Transact SQL)
    /// </summary>
    public class Count : BaseFunction
    {
        /// <summary>
        /// Gibt die Anzahl der Einträge der gegebenen Gruppierung (Feldes) zurück.
        /// <br />SQLite
        /// <br />MS-SQL (Transact SQL)
        /// </summary>
        /// <param name="field">Der Feldname</param>
        public Count(string field)
        {
            // The name is wrapped in a Field expression; only a field, not an arbitrary
            // expression, can be counted.
            _parameters = new Expressions.BaseExpression[] { new Expressions.Field(field) };
        }

        /// <summary>
        /// Gibt die Anzahl der Einträge der gegebenen Gruppierung (Feldes) zurück.
        /// <br />SQLite
        /// <br />MS-SQL (Transact SQL)
        /// </summary>
        /// <param name="expression">Die Feld Expression</param>
        public Count(TelreVio.Expressions.Field expression)
        {
            _parameters = new Expressions.BaseExpression[] { expression };
        }


        protected override string DeclareValueMSSQL()
        {
            // COUNT of a field skips rows where that field is NULL in these dialects.
            return string.Format("COUNT({0})", ResolvedParams());
        }

        protected override string DeclareValueSQLite()
        {
            return string.Format("COUNT({0})", ResolvedParams());
        }

        protected override string DeclareValueMSACCESS()
        {
            return DeclareValueMSSQL();
        }

        protected override string DeclareValuePostgreSQL()
        {
            return string.Format("COUNT({0})", ResolvedParams());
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
            // Goes through ExpressionValueMSSQL rather than the Access declare form; both produce
            // the same text.
            return ExpressionValueMSSQL();
        }

        protected override string ExpressionValuePostgreSQL()
        {
            return DeclareValuePostgreSQL();
        }
    }
}
