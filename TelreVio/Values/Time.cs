using System;

namespace TelreVio.Values
{
    /// <summary>
    /// SQLite:
    /// Zeit Wert im Format hh:mm:ss ohne # (HashMarks)
    /// <br />MS-SQL:
    /// Zeit Wert im Format hh:mm:ss ohne ' (Quotes)
    /// </summary>
    public class Time : BaseValue
    {
        /// <summary>
        /// Holds a DateTime or an expression; the render methods cast anything that is not an
        /// expression to DateTime.
        /// </summary>
        private object _value = null;


        /// <summary>
        /// SQLite:
        /// Zeit Wert im Format hh:mm:ss ohne # (HashMarks)
        /// <br />MS-SQL:
        /// Zeit Wert im Format hh:mm:ss ohne ' (Quotes)
        /// </summary>
        /// <param name="value">Der Zeit Wert</param>
        public Time(string value)
        {
            // The string, e.g. "14:05:09", is parsed here, so a malformed time fails at construction.
            _value = value == null ? null : (object)DateTime.Parse(value, System.Globalization.CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// SQLite:
        /// Zeit Wert im Format hh:mm:ss ohne # (HashMarks)
        /// <br />MS-SQL:
        /// Zeit Wert im Format hh:mm:ss ohne ' (Quotes)
        /// </summary>
        /// <param name="hour">Stunde</param>
        /// <param name="min">Minute</param>
        /// <param name="sec">Sekunde</param>
        public Time(int hour, int min, int sec)
        {
            // Only the time of day counts, so the smallest valid date is used as a neutral date
            // part.
            System.DateTime minDate = DateTime.MinValue;
            // Out-of-range parts, e.g. hour 24 or minute 60, throw here.
            _value = new System.DateTime(minDate.Year, minDate.Month, minDate.Day, hour, min, sec);
        }


        /// <summary>
        /// SQLite:
        /// Zeit Wert im Format hh:mm:ss ohne # (HashMarks)
        /// <br />MS-SQL:
        /// Zeit Wert im Format hh:mm:ss ohne ' (Quotes)
        /// </summary>
        /// <param name="value">Der Zeit Wert im .net Datetime Format</param>
        public Time(DateTime value)
        {
            _value = value;         
        }


        /// <summary>
        /// SQLite:
        /// Zeit Wert im Format hh:mm:ss ohne # (HashMarks)
        /// <br />MS-SQL:
        /// Zeit Wert im Format hh:mm:ss ohne ' (Quotes)
        /// </summary>
        /// <param name="value">Expression</param>
        public Time(TelreVio.Expressions.BaseExpression value)
        {
            _value = value;
        }



        protected override string DeclareValueMSSQL()
        {
            string val = "";

            // A null value renders as NULL, as in the SQLite and PostgreSQL paths.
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
                    // HH is the 24-hour clock, e.g. 14:05:09 for five past two in the afternoon.
                    val = Settings.Provider.DateValueQualifier() + ((DateTime)_value).ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + Settings.Provider.DateValueQualifier();
                }
            }

            return val;
        }

        protected override string DeclareValueSQLite()
        {
            string val = "";

            if (_value == null)
            {
                val = "NULL";
            }
            else if (_value is TelreVio.Expressions.BaseExpression)
            {

                val = ((TelreVio.Expressions.BaseExpression)_value).ExpressionValue();
            }
            else
            {
                // SQLite wraps the text in its Time() function, e.g. Time('14:05:09') if the
                // qualifier is a single quote.
                val = "Time(" + Settings.Provider.DateValueQualifier() + ((DateTime)_value).ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + Settings.Provider.DateValueQualifier() + ")";
            }

            return val;
        }

        protected override string DeclareValueMSACCESS()
        {
            return DeclareValueMSSQL();
        }

        protected override string DeclareValuePostgreSQL()
        {
            string val = "";

            if (_value == null)
            {
                val = "NULL";
            }
            else if (_value is TelreVio.Expressions.BaseExpression)
            {

                val = ((TelreVio.Expressions.BaseExpression)_value).ExpressionValue();
            }
            else
            {
                // PostgreSQL takes a typed literal, e.g. TIME '14:05:09'.
                val = "TIME " + Settings.Provider.DateValueQualifier() + ((DateTime)_value).ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) + Settings.Provider.DateValueQualifier();
            }

            return val;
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
