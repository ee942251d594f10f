/*
 * Renders the row-count aggregate COUNT(*) for every dialect and both renderings. No parameters
 * are set, so ResolvedParams() returns an empty array. The format string has no placeholders and
 * comes back unchanged.
 */
using System;
using TelreVio.Expressions;

namespace TelreVio.Functions.Aggregation
{
    public class CountAll : BaseFunction
    {
        #region Create
        public CountAll()
        {
            
        }
        #endregion

        #region Declare Value
        protected override string DeclareValueMSSQL()
        {
            return String.Format(@"COUNT(*)", ResolvedParams());
        }

        protected override string DeclareValueSQLite()
        {
            return String.Format(@"COUNT(*)", ResolvedParams());
        }

        protected override string DeclareValueMSACCESS()
        {
            return DeclareValueMSSQL();
        }

        protected override string DeclareValuePostgreSQL()
        {
            return String.Format(@"COUNT(*)", ResolvedParams());
        }
        #endregion

        #region value
        protected override string ExpressionValueMSSQL()
        {
            return this.DeclareValueMSSQL();
        }

        protected override string ExpressionValueSQLite()
        {
            return this.DeclareValueSQLite();
        }

        /// <summary>
        /// Goes through the MSSQL expression form, which returns the MSSQL declare form, so the
        /// text is again COUNT(*).
        /// </summary>
        protected override string ExpressionValueMSACCESS()
        {
            return this.ExpressionValueMSSQL();
        }

        protected override string ExpressionValuePostgreSQL()
        {
            return this.DeclareValuePostgreSQL();
        }
        #endregion

    }
}
