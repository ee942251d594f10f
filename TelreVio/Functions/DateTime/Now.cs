using System;

namespace TelreVio.Functions.DateTime
{
    /// <summary>
    /// Gibts das aktuelle Datum und die aktuelle Uhrzeit zurück.
    /// <br />SQLite
    /// <br />MS-SQL (Transact SQL)
    /// </summary>
    public class Now : BaseFunction
    {
        /// <summary>
        /// Gibts das aktuelle Datum und die aktuelle Uhrzeit zurück.
        /// <br />SQLite
        /// <br />MS-SQL (Transact SQL)
        /// </summary>
        public Now()
        {
            // No parameters; every dialect renders a fixed keyword or call.
            _parameters = null;
        }

        protected override string DeclareValueMSSQL()
        {
            return "GETDATE()";
        }

        protected override string DeclareValueSQLite()
        {
            // SQLite's datetime('now') is UTC; 'localtime' gives the local time, as the others do.
            return "datetime('now', 'localtime')";
        }

        protected override string DeclareValueMSACCESS()
        {
            return "Now()";
        }

        protected override string DeclareValuePostgreSQL()
        {
            // PostgreSQL uses the current_timestamp keyword without brackets.
            return "current_timestamp";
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
