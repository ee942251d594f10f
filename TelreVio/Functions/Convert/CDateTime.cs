/*
 * Wraps one expression in a dialect-specific conversion to a date/time value. The declare and
 * expression renderings give the same text, and the single parameter fills {0} through
 * ResolvedParams().
 */
using System;
using TelreVio.Expressions;

namespace TelreVio.Functions.Convert
{
    public class CDateTime : BaseFunction
    {
        #region Create
        public CDateTime(BaseExpression expr)
        {
            this._parameters = new BaseExpression[] { expr };
        }
        #endregion

        #region Declare Value
        /// <summary>
        /// Example with an argument rendering a: MSSQL gives "CAST(a AS DATETIME)", SQLite "CAST(a
        /// AS DATE)", MS Access "CDate(a)" and PostgreSQL "CAST(a AS TIMESTAMP)".
        /// </summary>
        protected override string DeclareValueMSSQL()
        {
            return String.Format(@"CAST({0} AS DATETIME)", ResolvedParams());
        }

        protected override string DeclareValueSQLite()
        {
            return String.Format(@"CAST({0} AS DATE)", ResolvedParams());
        }

        protected override string DeclareValueMSACCESS()
        {
            return String.Format(@"CDate({0})", ResolvedParams());
        }

        protected override string DeclareValuePostgreSQL()
        {
            return String.Format(@"CAST({0} AS TIMESTAMP)", ResolvedParams());
        }
        #endregion

        #region value
        /// <summary>
        /// Each expression form returns its dialect's declare form, so concatenated parts added by
        /// the base follow the same cast text.
        /// </summary>
        protected override string ExpressionValueMSSQL()
        {
            return this.DeclareValueMSSQL();
        }

        protected override string ExpressionValueSQLite()
        {
            return this.DeclareValueSQLite();
        }

        protected override string ExpressionValueMSACCESS()
        {
            return this.DeclareValueMSACCESS();
        }

        protected override string ExpressionValuePostgreSQL()
        {
            return this.DeclareValuePostgreSQL();
        }
        #endregion

    }
}
