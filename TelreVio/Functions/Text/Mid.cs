using System;

namespace TelreVio.Functions.Text
{
    /// <summary>
    /// Gibt einen Teilstring einer Zeichenfolge in SQL Server oder SQLite zurück.
    /// <br />SQLite
    /// <br />MS-SQL (Transact SQL)
    /// </summary>
    public class Mid : BaseFunction
    {
        /// <summary>
        /// Gibt einen Teilstring einer Zeichenfolge in SQL Server oder SQLite zurück.
        /// <br />SQLite
        /// <br />MS-SQL (Transact SQL)
        /// </summary>
        /// <param name="expression">Der String</param>
        /// <param name="start">Der Start des Teilstrings (Der erste Character hat die Position 1; negative Zahlen sind an den Anfang des Strings verwiesen, auch wenn die Länge des Teilstrings kürzer wird)</param>
        /// <param name="length">Die Länge des Teilstrings in der aktuell verwendeten Domains.</param>
        public Mid(TelreVio.Expressions.BaseExpression expression, int start, int length)
        {
            // Start and length are turned into Numeric values so they render as plain number
            // literals.
            _parameters = new Expressions.BaseExpression[] {expression, new Values.Numeric(start), new Values.Numeric(length)};
        }

        /// <summary>
        /// Gibt einen Teilstring einer Zeichenfolge in SQL Server oder SQLite zurück.
        /// <br />SQLite
        /// <br />MS-SQL (Transact SQL)
        /// </summary>
        /// <param name="expression">Der String</param>
        /// <param name="start">Der Start des Teilstrings (Der erste Character hat die Position 1; negative Zahlen sind an den Anfang des Strings verwiesen, auch wenn die Länge des Teilstrings kürzer wird)</param>
        /// <param name="length">Die Länge des Teilstrings in der aktuell verwendeten Domains.</param>
       public Mid(TelreVio.Expressions.BaseExpression expression, TelreVio.Expressions.BaseExpression start, TelreVio.Expressions.BaseExpression length)
        {
            // Start and length can also be expressions, for example columns or calculations.
            _parameters = new Expressions.BaseExpression[] { expression, start, length };
        }


        protected override string DeclareValueMSSQL()
        {
            // The argument order is always string, start, length; the three format slots rely on
            // exactly three parameters.
            return string.Format("SUBSTRING({0},{1},{2})", ResolvedParams());
        }

        protected override string DeclareValueSQLite()
        {
            // SQLite uses the name SUBSTR.
            return string.Format("SUBSTR({0},{1},{2})", ResolvedParams());
        }

        protected override string DeclareValueMSACCESS()
        {
            // Access uses Mid with the same three arguments.
            return string.Format("Mid({0},{1},{2})", ResolvedParams());
        }

        protected override string DeclareValuePostgreSQL()
        {
            return string.Format("SUBSTRING({0},{1},{2})", ResolvedParams());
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
