/*
 * Base for every SQL expression, with two renderings, DeclareValue() and ExpressionValue(), which
 * subclasses may make differ. Each rendering reads the dialect from Settings.Provider and calls
 * the matching abstract per-dialect method. It then appends every concatenated expression in
 * insertion order, each after one space and rendered the same way recursively. Subclasses supply
 * the eight dialect methods, and callers add trailing parts with AddConcatExpression.
 */
using TelreVio.Functions.Convert;
using TelreVio.Values;
using System;
using System.Collections.Generic;

namespace TelreVio.Expressions
{
    public abstract class BaseExpression
    {
        #region Concat expression
        /// <summary>
        /// Parts appended after this expression's own text. The list is empty by default, so both
        /// renderings then return just the dialect text.
        /// </summary>
        private List<TelreVio.Expressions.BaseExpression> m_concatExpression = new List<BaseExpression>();

        public TelreVio.Expressions.BaseExpression AddConcatExpression(string literal)
        {
            return AddConcatExpression(new Literal(literal));
        }

        /// <summary>
        /// Returns this, so calls chain. Example: an expression rendering a with parts rendering b
        /// and c gives "a b c".
        /// </summary>
        public TelreVio.Expressions.BaseExpression AddConcatExpression(TelreVio.Expressions.BaseExpression expr)
        {
            m_concatExpression.Add(expr);
            return this;
        }
        #endregion

        /// <summary>
        /// A dialect value outside the four cases throws before any concatenated part is rendered.
        /// </summary>
        internal string DeclareValue()
        {
            string result = "";

            switch (Settings.Provider.Dialect())
            {
                case TelreVio.Enums.DatabaseDialect.MSSQL:
                    result = this.DeclareValueMSSQL();
                    break;

                case TelreVio.Enums.DatabaseDialect.SQLite:
                    result = this.DeclareValueSQLite();
                    break;

                case TelreVio.Enums.DatabaseDialect.MSACCESS:
                    result = this.DeclareValueMSACCESS();
                    break;

                case TelreVio.Enums.DatabaseDialect.PostgreSQL:
                    result = this.DeclareValuePostgreSQL();
                    break;

                default:
                    throw new Exception("Dialekt nicht implementiert!");
            }

            foreach (BaseExpression expr in m_concatExpression)
            {
                // Concatenated parts follow after a space, as in ExpressionValue.
                result += " " + expr.DeclareValue();
            }

            return result;
        }
        /// <summary>
        /// Same dispatch as DeclareValue, but parts are rendered with ExpressionValue, so each
        /// part's own concatenations are included too.
        /// </summary>
        internal string ExpressionValue()
        {
            string result = "";

            switch (Settings.Provider.Dialect())
            {
                case TelreVio.Enums.DatabaseDialect.MSSQL:
                    result = this.ExpressionValueMSSQL();
                    break;

                case TelreVio.Enums.DatabaseDialect.SQLite:
                    result = this.ExpressionValueSQLite();
                    break;

                case TelreVio.Enums.DatabaseDialect.MSACCESS:
                    result = this.ExpressionValueMSACCESS();
                    break;

                case TelreVio.Enums.DatabaseDialect.PostgreSQL:
                    result = this.ExpressionValuePostgreSQL();
                    break;

                default:
                    throw new Exception("Dialekt nicht implementiert!");
            }

            foreach (BaseExpression expr in m_concatExpression)
            {
                result += " " + expr.ExpressionValue();
            }

            return result;
        }

        protected abstract string DeclareValueMSSQL();
        protected abstract string DeclareValueSQLite();
        protected abstract string DeclareValueMSACCESS();
        protected abstract string DeclareValuePostgreSQL();

        protected abstract string ExpressionValueMSSQL();
        protected abstract string ExpressionValueSQLite();
        protected abstract string ExpressionValueMSACCESS();
        protected abstract string ExpressionValuePostgreSQL();
    }
}
