/*
 * Wraps one expression in a dialect-specific conversion to a boolean-like value. The declare and
 * expression renderings give the same text, and the single parameter fills {0} through
 * ResolvedParams().
 */
using System;
using TelreVio.Expressions;

namespace TelreVio.Functions.Convert
{
    public class CBoolean : BaseFunction
    {
        #region Create
        public CBoolean(BaseExpression expr)
        {
            this._parameters = new BaseExpression[] { expr };
        }
        #endregion

        #region Declare Value
        /// <summary>
        /// Example with an argument rendering a: MSSQL and PostgreSQL give "CAST(a AS BOOLEAN)",
        /// SQLite gives "CAST(a AS NUMERIC)" and MS Access gives "CBool(a)".
        /// </summary>
        protected override string DeclareValueMSSQL()
        {
            return String.Format(@"CAST({0} AS BOOLEAN)", ResolvedParams());
        }

        protected override string DeclareValueSQLite()
        {
            return String.Format(@"CAST({0} AS NUMERIC)", ResolvedParams());
        }

        protected override string DeclareValueMSACCESS()
        {
            return String.Format(@"CBool({0})", ResolvedParams());
        }

        protected override string DeclareValuePostgreSQL()
        {
            return String.Format(@"CAST({0} AS BOOLEAN)", ResolvedParams());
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
