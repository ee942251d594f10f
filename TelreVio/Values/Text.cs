using System;

namespace TelreVio.Values
{
    /// <summary>
    /// Text Wert
    /// </summary>
    public class WildcardText : BaseValue
    {
        /// <summary>
        /// Holds either the pattern string or an expression; a null string fails on Replace below.
        /// </summary>
        private object _value;


        /// <summary>
        /// Text Wert für einen Text mit Wildcard Ausdrücken. Ebenfalls ersetzt er die * und ? im Text je nach SQL Syntax.
        /// <br />Wildcards für z.B.SQLite: '%' und '_' 
        /// <br />Wildcards für z.B. MS Access: '*' und '?'
        /// </summary>
        /// <param name="value">Der Text Wert</param>
        public WildcardText(string value)
        {
            _value = value;
        }


        /// <summary>
        /// Text Wert für einen Text mit Wildcard Ausdrücken. Ebenfalls ersetzt er die * und ? im Text je nach SQL Syntax.
        /// <br />Wildcards für z.B.SQLite: '%' und '_' 
        /// <br />Wildcards für z.B. MS Access: '*' und '?'
        /// </summary>
        /// <param name="value">Expression</param>
        public WildcardText(TelreVio.Expressions.BaseExpression value)
        {
            _value = value;
        }



        protected override string DeclareValueMSSQL()
        {

            string val = "";

            if (_value is TelreVio.Expressions.BaseExpression)
            {
                // An expression, e.g. a column, is written as it is, not as a text literal.
                return ((TelreVio.Expressions.BaseExpression)_value).ExpressionValue();
            }
            else
            {
                val = (string)_value;
            }

            // First shield escaped wildcards (\* and \?) behind placeholders so the next step does
            // not treat them as wildcards.
            val = val.Replace("\\*", "{EscapedZeroOrMoreWildcardChar}").Replace("\\?", "{EscapedSingleCharWildcardChar}");
            // Unescaped * and ? become placeholders that mark real wildcards.
            val = val.Replace("*", "{ZeroOrMoreWildcardChar}").Replace("?", "{SingleCharWildcardChar}");
            // The shielded characters come back as plain * and ?.
            val = val.Replace("{EscapedZeroOrMoreWildcardChar}", "*").Replace("{EscapedSingleCharWildcardChar}", "?");

            // Characters that are wildcards in the target dialect but were literal in the input
            // are escaped; this runs before the placeholders are expanded so real wildcards are
            // not escaped too.
            val = val.Replace(Settings.Provider.ZeroOrMoreWildcardChar(), Settings.Provider.EscapedZeroOrMoreWildcardChar()).Replace(Settings.Provider.SingleCharWildcardChar(), Settings.Provider.EscapedSingleCharWildcardChar());

            // Only now are the marked wildcards replaced with the dialect's own wildcard
            // characters, e.g. a*b can become a%b.
            val = val.Replace("{ZeroOrMoreWildcardChar}", Settings.Provider.ZeroOrMoreWildcardChar()).Replace("{SingleCharWildcardChar}", Settings.Provider.SingleCharWildcardChar());


            // Quoting is the last step so that doubled qualifiers are not changed by the wildcard
            // replacements.
            val = Settings.Provider.StringValueQualifier() + val.Replace(Settings.Provider.StringValueQualifier(), Settings.Provider.StringValueQualifier() + Settings.Provider.StringValueQualifier()) + Settings.Provider.StringValueQualifier();

            return val;

        }

        protected override string DeclareValueSQLite()
        {
            // SQLite is told the escape character through an ESCAPE clause added after the quoted
            // pattern.
            return DeclareValueMSSQL() + " ESCAPE '\\'";
        }

        protected override string DeclareValueMSACCESS()
        {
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

    /// <summary>
    /// Text Wert
    /// </summary>
    public class Text : BaseValue
    {
        /// <summary>
        /// Holds the string or an expression; unlike WildcardText, * and ? are left as they are.
        /// </summary>
        private object _value;


        /// <summary>
        /// Text Wert
        /// </summary>
        /// <param name="value">Der Text Wert</param>
        public Text(string value)
        {
            _value = value;
        }


        /// <summary>
        /// Text Wert
        /// </summary>
        /// <param name="value">Expression</param>
        public Text(TelreVio.Expressions.BaseExpression value)
        {
            _value = value;
        }



        protected override string DeclareValueMSSQL()
        {

            string val = "";

            if (_value is TelreVio.Expressions.BaseExpression)
            {
                // An expression, e.g. a column, is written as it is, not as a text literal.
                return ((TelreVio.Expressions.BaseExpression)_value).ExpressionValue();
            }
            else
            {
                val = (string)_value;
            }

            // Doubling the qualifier inside the text keeps it a single literal, e.g. O'Neil
            // becomes 'O''Neil' when the qualifier is a single quote.
            val = Settings.Provider.StringValueQualifier() + val.Replace(Settings.Provider.StringValueQualifier(), Settings.Provider.StringValueQualifier() + Settings.Provider.StringValueQualifier()) + Settings.Provider.StringValueQualifier();

            return val;

        }

        protected override string DeclareValueSQLite()
        {
            return DeclareValueMSSQL();
        }

        protected override string DeclareValueMSACCESS()
        {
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
