using System.Collections.Generic;

using TelreVio.Values;
using TelreVio.Expressions;

namespace TelreVio.Statements
{
    /// <summary>
    /// Represents an Insert statement
    /// </summary>
    public class InsertStatement : BaseStatement
    {  

        /// <summary>
        /// Collection of fields
        /// </summary>
        protected List<Field> _Fields = new List<Field>();    

        /// <summary>
        /// Collection of value
        /// </summary>
        protected List<BaseValue> _Values = new List<BaseValue>();

        /// <summary>
        /// Collection of tables
        /// </summary>
        protected List<Table> _Tables = new List<Table>();

        /// <summary>
        /// Unknown value place holder.
        /// Ex: ?
        /// </summary>
        protected string PlaceHolder = "?";


        // Constructor

        public InsertStatement()
        {
        }


        // Public Functions

        /// <summary>
        /// Adds a table
        /// </summary>
        /// <param name="table">The table to add</param>
        /// <returns>The current array with the added row</returns>
        public InsertStatement AddTable(Table table)
        {
            _Tables.Add(table);
            return this;
        }

        /// <summary>
        /// Adds a table
        /// </summary>
        /// <param name="table">The table to add</param>
        /// <returns>The current array with the added row</returns>
        public InsertStatement AddTable(string table)
        {
            _Tables.Add(new Table(table));
            return this;
        }

        /// <summary>
        /// Adds a (field,value) pair
        /// </summary>
        /// <param name="field">The field to add</param>
        /// <param name="value">The value to add</param>
        /// <returns>The current array with the added row</returns>
        public InsertStatement AddPair(Field field, BaseValue value)
        {
            // Adds the field and the value together so both lists stay at the same index.
            _Fields.Add(field);
            _Values.Add(value);
            return this;
        }

        /// <summary>
        /// Adds an array of fields
        /// </summary>
        /// <param name="fields">The array of fields</param>
        /// <returns>The current array with the added row</returns>
        public InsertStatement AddFields(string[] fields)
        {
            // Each name goes through the string overload of the Field constructor, so it is
            // cleaned by the current provider at the moment of adding.
            foreach (string field in fields)
                this.AddField(new Field(field));
            return this;
        }

        /// <summary>
        /// Adds a field
        /// </summary>
        /// <param name="field">The field</param>
        /// <returns>The current array with the added row</returns>
        public InsertStatement AddField(string field)
        {
            this.AddField(new Field(field));
            return this;
        }

        /// <summary>
        /// Adds a field
        /// </summary>
        /// <param name="field">The field</param>
        /// <returns>The current array with the added row</returns>
        public InsertStatement AddField(Field field)
        {
            _Fields.Add(field);
            return this;
        }

        /// <summary>
        /// Adds a value
        /// </summary>
        /// <param name="value">The value to add</param>
        /// <returns>The current array with the added row</returns>
        public InsertStatement AddValue(BaseValue value)
        {
            _Values.Add(value);
            return this;
        }


        // Expression values

        /// <summary>
        /// The expression statement for Microsoft SQL Server
        /// </summary>
        /// <returns>The expression</returns>
        protected override string ExpressionValueMSSQL()
        {
            // Fields and values are stored in separate lists. AddPair keeps them aligned, but
            // AddField and AddValue can leave the counts different, and that mismatch is emitted
            // as it stands.
            string _result = "INSERT INTO ";

            // Tables
            // ******
            int i = 0;
            foreach (Table table in _Tables)
            {

                if (i > 0)
                    _result += ", ";

                _result += table.ExpressionValue();

                i++;
            }

            // Fields
            // ******
            if (_Fields.Count > 0)
            {
                // The column list is written only when fields exist. It ends with ") " and is then
                // followed by " VALUES", which gives a double space.
                _result += " (";

                i = 0;
                foreach (Field field in _Fields)
                {
                    if (i > 0)
                        _result += ", ";

                    _result += field.ExpressionValue();

                    i++;
                }

                _result += ") ";
            }

            // Values
            // ******
            if (_Values.Count > 0)
            {
                // Explicit values take priority. When any values exist, they are all written and
                // the field count is not checked against them.
                _result += " VALUES (";

                i = 0;
                foreach (BaseValue value in _Values)
                {
                    if (i > 0)
                        _result += ", ";

                    _result += value.ExpressionValue();

                    i++;
                }

                _result += ") ";
            }
            else
            {
                // When there are no values, one placeholder is written per field. For example,
                // fields a, b give "VALUES (?, ?) ".
                if (_Fields.Count > 0)
                {
                    _result += " VALUES (";

                    i = 0;
                    foreach (Field field in _Fields)
                    {
                        if (i > 0)
                            _result += ", ";

                        // The placeholder is the same literal for every position, so parameters
                        // can only be bound by their order.
                        _result += this.PlaceHolder;

                        i++;
                    }

                    _result += ") ";
                }
            }

            return _result;
        }

        /// <summary>
        /// The expression value for SQLite
        /// </summary>
        /// <returns>The expression</returns>
        protected override string ExpressionValueSQLite()
        {
            return this.ExpressionValueMSSQL();
        }

        /// <summary>
        /// The expression statement for Microsoft Access
        /// </summary>
        /// <returns>The expression</returns>
        protected override string ExpressionValueMSACCESS()
        {
            return this.ExpressionValueMSSQL();
        }

        /// <summary>
        /// The expression statement for PostgreSQL
        /// </summary>
        /// <returns>The expression</returns>
        protected override string ExpressionValuePostgreSQL()
        {
            return this.ExpressionValueMSSQL();
        }


        // Declare values

        /// <summary>
        /// The declare statement for Microsoft SQL Server
        /// </summary>
        /// <returns>The expression</returns>
        protected override string DeclareValueMSSQL()
        {
            return this.ExpressionValueMSSQL();
        }

        /// <summary>
        /// The expression value for SQLite
        /// </summary>
        /// <returns>The expression</returns>
        protected override string DeclareValueSQLite()
        {
            return this.ExpressionValueMSSQL();
        }

        /// <summary>
        /// The declare statement for Microsoft Access
        /// </summary>
        /// <returns>The expression</returns>
        protected override string DeclareValueMSACCESS()
        {
            return this.ExpressionValueMSSQL();
        }

        /// <summary>
        /// The declare statement for PostgreSQL
        /// </summary>
        /// <returns>The expression</returns>
        protected override string DeclareValuePostgreSQL()
        {
            return this.ExpressionValueMSSQL();
        }
      
    }
}
