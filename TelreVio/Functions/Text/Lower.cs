using System;

namespace TelreVio.Functions.Text
{
    /// <summary>
    /// Konvertiert den Wert aus String(s) in Kleinschreibung um.
    /// <br />SQLite(?)
    /// <br />MS-SQL (Transact SQL)
    /// </summary>
    public class Lower : BaseFunction
    {
        /// <summary>
        /// Konvertiert den Wert aus String(s) in Kleinschreibung um.
        /// <br />SQLite(?)
        /// <br />MS-SQL (Transact SQL)
        /// </summary>
        /// <param name="expression">Der zu ändernde Wert</param>
        public Lower(TelreVio.Expressions.BaseExpression expression)
        {
            // Single parameter rendered by ResolvedParams.
            _parameters = new Expressions.BaseExpression[] {expression};
        }


        protected override string DeclareValueMSSQL()
        {
            // LOWER is the same in all four dialects.
            return string.Format("LOWER({0})", ResolvedParams());
        }

        protected override string DeclareValueSQLite()
        {
            return string.Format("LOWER({0})", ResolvedParams());
        }

        protected override string DeclareValueMSACCESS()
        {
            return DeclareValueMSSQL();
        }

        protected override string DeclareValuePostgreSQL()
        {
            return string.Format("LOWER({0})", ResolvedParams());
        }




        protected override string ExpressionValueMSSQL()
        {
            return DeclareValueMSSQL();
        }

        protected override string ExpressionValueSQLite()
        {
            // Reuses the SQL Server form, which is the same text as the SQLite declare form.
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
