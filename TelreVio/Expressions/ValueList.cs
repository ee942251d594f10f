using System;
using System.Collections.Generic;
using TelreVio.Values;

namespace TelreVio.Expressions
{
    /// <summary>
    /// Represents a collection of values of the same type.
    /// This can be used for list for different functions, comparison etc. 
    /// </summary>
    public class ValueList : BaseExpression
    {
        /// <summary>
        /// Items keep insertion order, and that order is the order they are rendered in.
        /// </summary>
        private List<BaseValue> _values = new List<BaseValue>();

        /// <summary>
        /// Creates a value list class
        /// </summary>
        public ValueList() { }

        /// <summary>
        /// Creates a list of BaseValues
        /// </summary>
        /// <param name="values">BaseValues to add</param>
        public ValueList(params BaseValue[] values)
        {
            foreach (BaseValue v in values)
                this._values.Add(v);
        }

        /// <summary>
        /// Creates a list of strings
        /// </summary>
        /// <param name="values">strings to add</param>
        public ValueList(params string[] values)
        {
            // Each string becomes a Text value, so it is rendered the way Text renders, not as raw
            // SQL.
            foreach (string v in values)
                this._values.Add(new Text(v));
        }

        /// <summary>
        /// Creates a list of Longs
        /// </summary>
        /// <param name="values">long to add</param>
        public ValueList(params long[] values)
        {
            foreach (long v in values)
                this._values.Add(new Numeric(v));
        }

        /// <summary>
        /// Creates a list of Decimals
        /// </summary>
        /// <param name="values">decimal to add</param>
        public ValueList(params decimal[] values)
        {
            foreach (decimal v in values)
                this._values.Add(new Numeric(v));
        }

        /// <summary>
        /// Adds a Basevalue to the list
        /// </summary>
        /// <param name="value">value to add</param>
        public void Add(BaseValue value)
        {
            _values.Add(value);
        }

        /// <summary>
        /// Joins the values' declared text with bare commas and no spaces; values 1 and 2 give
        /// "1,2". An empty list gives "".
        /// </summary>
        protected override string DeclareValueMSSQL()
        {
            string fields = "";
            foreach (BaseValue value in _values)
                fields += value.DeclareValue() + ",";
            // TrimEnd strips every trailing comma, including any that end the last value's own
            // text.
            fields = fields.TrimEnd(',');

            return fields;
        }
        protected override string DeclareValueSQLite()
        {
            // Every dialect shares the MSSQL rendering, so a change there affects all of them.
            return this.DeclareValueMSSQL();
        }
        protected override string DeclareValueMSACCESS()
        {
            return this.DeclareValueMSSQL();
        }
        protected override string DeclareValuePostgreSQL()
        {
            return this.DeclareValueMSSQL();
        }
        /// <summary>
        /// The expression form is the same as the declared form for a list.
        /// </summary>
        protected override string ExpressionValueMSSQL()
        {
            return this.DeclareValueMSSQL();
        }
        protected override string ExpressionValueSQLite()
        {
            return this.ExpressionValueMSSQL();
        }
        protected override string ExpressionValueMSACCESS()
        {
            return this.ExpressionValueMSSQL();
        }
        protected override string ExpressionValuePostgreSQL()
        {
            return this.ExpressionValueMSSQL();
        }

    }
}
