using System;

namespace TelreVio.Values
{
    /// <summary>
    /// Numerischer Wert
    /// </summary>
    public class Numeric : BaseValue
    {
        /// <summary>
        /// Boxes whichever numeric type the constructor received, or an expression.
        /// </summary>
        private object _value = null;


        /// <summary>
        /// Numerischer Wert als Int32
        /// </summary>
        /// <param name="value">Numerischer Wert als Int32</param>
        public Numeric(int value) { _value = value; }


        /// <summary>
        /// Numerischer Wert als Int64
        /// </summary>
        /// <param name="value">Numerischer Wert als Int64</param>
        public Numeric(Int64 value) { _value = value; }


        /// <summary>
        /// Numerischer Wert als Double
        /// </summary>
        /// <param name="value">Numerischer Wert als Double</param>
        public Numeric(Double value) { _value = value; }


        /// <summary>
        /// Numerischer Wert als Single
        /// </summary>
        /// <param name="value">Numerischer Wert als Single</param>
        public Numeric(Single value) { _value = value; }


        /// <summary>
        /// Numerischer Wert als Decimal
        /// </summary>
        /// <param name="value">Numerischer Wert als Decimal</param>
        public Numeric(decimal value) { _value = value; }


        /// <summary>
        /// Numerischer Wert als Int16
        /// </summary>
        /// <param name="value">Numerischer Wert als Int16</param>
        public Numeric(Int16 value) { _value = value; }


        /// <summary>
        /// Numerischer Wert als Expression
        /// </summary>
        /// <param name="value">Expression</param>
        public Numeric(TelreVio.Expressions.BaseExpression value)
        {
            _value = value;
        }



        protected override string DeclareValueMSSQL()
        {
            string val = "";

            if (_value is TelreVio.Expressions.BaseExpression)
            {
                val = ((TelreVio.Expressions.BaseExpression)_value).ExpressionValue();
            }
            else
            {
                // Replacing the comma turns a decimal separator from a culture such as German into
                // a point, e.g. 3,5 becomes 3.5; a culture that writes thousands separators with a
                // comma would also have them replaced.
                val = _value.ToString().Replace(",", ".");
            }

            return val;
        }

        protected override string DeclareValueSQLite()
        {
            // Number literals are written the same way in every dialect.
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
