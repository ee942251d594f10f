using System;

namespace TelreVio.Values
{
    /// <summary>
    /// Guid Wert
    /// </summary>
    public class Guid : BaseValue
    {
        /// <summary>
        /// Holds either a System.Guid or an expression; the render methods test which one it is.
        /// </summary>
        private object _value = null;


        /// <summary>
        /// Guid Wert
        /// </summary>
        /// <param name="value">Der Guid Wert</param>
        public Guid(string value)
        {
            // The string is parsed here, so a malformed Guid fails at construction, not when SQL
            // is built.
            _value = new System.Guid(value);
        }


        /// <summary>
        /// Guid Wert
        /// </summary>
        /// <param name="value">Der Guid Wert</param>
        public Guid(System.Guid value)
        {
            _value = value;
        }


        /// <summary>
        /// Guid Wert
        /// </summary>
        /// <param name="value">Expression Wert</param>
        public Guid(TelreVio.Expressions.BaseExpression value)
        {
            _value = value;
        }



        protected override string DeclareValueMSSQL()
        {

            string val = "";

            if (_value == null)
            {
                return "NULL";
            }
            else if (_value is TelreVio.Expressions.BaseExpression)
            {
                // An expression, e.g. a column, is written as it is, not as a text literal.
                return ((TelreVio.Expressions.BaseExpression)_value).ExpressionValue();
            }
            else
            {
                val = ((System.Guid)_value).ToString();
            }

            // Wraps the text in the provider's string qualifier and doubles any qualifier inside
            // it, so a Guid comes out as quoted text.
            val = Settings.Provider.StringValueQualifier() + val.Replace(Settings.Provider.StringValueQualifier(), Settings.Provider.StringValueQualifier() + Settings.Provider.StringValueQualifier()) + Settings.Provider.StringValueQualifier();
            return val;

        }

        protected override string DeclareValueSQLite()
        {
            string val = "";

            // A null (a null expression) renders as NULL, as in DeclareValueMSSQL.
            if (_value == null)
            {
                val = "NULL";
            }
            else
            {
                if (_value is TelreVio.Expressions.BaseExpression)
                {
                    val = ((TelreVio.Expressions.BaseExpression)_value).ExpressionValue();
                }
                else
                {
                    val = Settings.Provider.StringValueQualifier() + ((System.Guid)_value).ToString().Replace(Settings.Provider.StringValueQualifier(), Settings.Provider.StringValueQualifier() + Settings.Provider.StringValueQualifier()) + Settings.Provider.StringValueQualifier();
                }
            }

            return val;
        }

        protected override string DeclareValueMSACCESS()
        {
            // Access and PostgreSQL use the same quoted form as SQL Server.
            return DeclareValueMSSQL();
        }

        protected override string DeclareValuePostgreSQL()
        {
            return DeclareValueMSSQL();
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
