using System.Linq;

namespace TelreVio.Functions.Text
{
    /// <summary>
    /// Entfernt den Anfang und das Ende des Wertes.
    /// <br />SQLite
    /// <br />MS-SQL (Transact SQL)
    /// </summary>
    public class Trim : BaseFunction
    {
        /// <summary>
        /// Entfernt den Anfang und das Ende des Wertes.
        /// <br />SQLite
        /// <br />MS-SQL (Transact SQL)
        /// </summary>
        /// <param name="expression">Der zu änderneden Wert</param>
        public Trim(TelreVio.Expressions.BaseExpression expression)
        {
            // Single parameter rendered by ResolvedParams.
            _parameters = new Expressions.BaseExpression[] {expression};
        }


        protected override string DeclareValueMSSQL()
        {
            // Shared by SQL Server, SQLite and Access.
            return string.Format("TRIM({0})", ResolvedParams());
        }

        protected override string DeclareValueSQLite()
        {
            return string.Format("TRIM({0})", ResolvedParams());
        }

        protected override string DeclareValueMSACCESS()
        {
            return DeclareValueMSSQL();
        }

        protected override string DeclareValuePostgreSQL()
        {
            // PostgreSQL gets the standard SQL form that names which sides are trimmed.
            return string.Format("TRIM(both from {0})", ResolvedParams());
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
            return ExpressionValueMSSQL();
        }

        protected override string ExpressionValuePostgreSQL()
        {
            return DeclareValuePostgreSQL();
        }
    }
}
