using System;

namespace TelreVio.Functions.Text
{
    /// <summary>
    /// Konvertiert den Wert aus String(s) in Grossschreibung um.
    /// <br />SQLite(?)
    /// <br />MS-SQL (Transact SQL)
    /// </summary>
    public class Upper : BaseFunction
    {
        /// <summary>
        /// Konvertiert den Wert aus String(s) in Grossschreibung um.
        /// <br />SQLite(?)
        /// <br />MS-SQL (Transact SQL)
        /// </summary>
        /// <param name="expression">Der zu änderneden Wert</param>
        public Upper(TelreVio.Expressions.BaseExpression expression)
        {
            // Single parameter rendered by ResolvedParams.
            _parameters = new Expressions.BaseExpression[] {expression};
        }


        protected override string DeclareValueMSSQL()
        {
            // UPPER is the same in all four dialects.
            return string.Format("UPPER({0})", ResolvedParams());
        }

        protected override string DeclareValueSQLite()
        {
            return string.Format("UPPER({0})", ResolvedParams());
        }

        protected override string DeclareValueMSACCESS()
        {
            return DeclareValueMSSQL();
        }

        protected override string DeclareValuePostgreSQL()
        {
            return string.Format("UPPER({0})", ResolvedParams());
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
