/*
 * Renders the MAX aggregate over one field, with the same text for every dialect and both
 * renderings. BaseFunction.ResolvedParams() renders the single parameter with ExpressionValue()
 * and it is placed at {0}.
 */
using System;
using TelreVio.Expressions;

namespace TelreVio.Functions.Aggregation
{
    public class Max : BaseFunction
    {
        #region Create
        /// <summary>
        /// The name is wrapped in a Field, so it renders the way Field renders.
        /// </summary>
        public Max(string field)
        {
            this._parameters = new BaseExpression[] { new Field(field) };
        }

        public Max(Field expression)
        {
            this._parameters = new BaseExpression[] { expression };
        }
        #endregion

        #region Declare Value
        /// <summary>
        /// The string[] from ResolvedParams() binds as the params object[] of String.Format, so {0}
        /// is the first parameter. A field rendering a gives "MAX(a)".
        /// </summary>
        protected override string DeclareValueMSSQL()
        {
            return String.Format(@"MAX({0})", ResolvedParams());
        }

        protected override string DeclareValueSQLite()
        {
            return String.Format(@"MAX({0})", ResolvedParams());
        }

        protected override string DeclareValueMSACCESS()
        {
            return DeclareValueMSSQL();
        }

        protected override string DeclareValuePostgreSQL()
        {
            return String.Format(@"MAX({0})", ResolvedParams());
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
