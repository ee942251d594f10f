using System.Collections.Generic;

using TelreVio.Enums;
using TelreVio.Values;
using TelreVio.Expressions;
using TelreVio.Clauses;


namespace TelreVio.Statements
{
    /// <summary>
    /// Builds an UPDATE statement from tables, SET field/value pairs and AND/OR where comparisons.
    /// It produces the same text for every dialect.
    /// </summary>
    public class UpdateStatement : BaseStatement
    {
        /// <summary>
        /// The SET fields.
        /// </summary>
        protected List<Field> _Fields = new List<Field>();

        /// <summary>
        /// The corresponding SET values.
        /// </summary>
        protected List<BaseValue> _Values = new List<BaseValue>();

        /// <summary>
        /// The tables in the FROM statement.
        /// </summary>
        protected List<Table> _Tables = new List<Table>();

        /// <summary>
        /// The wheres conditions.
        /// </summary>
        protected List<Comparison> _wheresClauses = new List<Comparison>();

        /// <summary>
        /// Unknown value place holder.
        /// Ex: ?
        /// </summary>
        protected string PlaceHolder = "?";
        

        // Constructor

        public UpdateStatement()
        {
        }


        // Public Functions

        /// <summary>
        /// Adds a table
        /// </summary>
        /// <param name="table">The table to add</param>
        /// <returns>The current array with the added row</returns>
        public UpdateStatement AddTable(Table table)
        {
            _Tables.Add(table);
            return this;
        }

        /// <summary>
        /// Adds a table
        /// </summary>
        /// <param name="table">The table to add</param>
        /// <returns>The current array with the added row</returns>
        public UpdateStatement AddTable(string table)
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
        public UpdateStatement AddPair(Field field, BaseValue value)
        {
            // Adding field and value together keeps the index alignment that the SET loop relies
            // on.
            _Fields.Add(field);
            _Values.Add(value);
            return this;
        }

        /// <summary>
        /// Adds an array of fields
        /// </summary>
        /// <param name="fields">The array of fields</param>
        /// <returns>The current array with the added row</returns>
        public UpdateStatement AddFields(string[] fields)
        {
            foreach (string field in fields)
                this.AddField(new Field(field));
            return this;
        }

        /// <summary>
        /// Adds a field
        /// </summary>
        /// <param name="field">The field</param>
        /// <returns>The current array with the added row</returns>
        public UpdateStatement AddField(string field)
        {
            this.AddField(new Field(field));
            return this;
        }

        /// <summary>
        /// Adds a field
        /// </summary>
        /// <param name="field">The field</param>
        /// <returns>The current array with the added row</returns>
        public UpdateStatement AddField(Field field)
        {
            _Fields.Add(field);
            return this;
        }

        /// <summary>
        /// Adds a value
        /// </summary>
        /// <param name="value">The value to add</param>
        /// <returns>The current array with the added row</returns>
        public UpdateStatement AddValue(BaseValue value)
        {
            _Values.Add(value);
            return this;
        }

        /// <summary>
        /// Adds a where comparison expression
        /// </summary>
        /// <param name="field">The field</param>
        /// <param name="compareOperator">The comparison operator</param>
        /// <param name="expr2">The expression to compare agains</param>
        /// <returns>The comparison</returns>
        public Comparison AddWhere(string field, Enums.ComparisonOperator compareOperator, BaseExpression expr2)
        {
            // Field names given as strings are cleaned by the current provider and joined with
            // AND.
            return this.AddWhere(LogicOperator.And, new Field(field), compareOperator, expr2);
        }

        /// <summary>
        /// Adds a where comparison expression
        /// </summary>
        /// <param name="expr1">Expression 1</param>
        /// <param name="compareOperator">The comparison operator</param>
        /// <param name="expr2">The expression to compare agains</param>
        /// <returns>The comparison</returns>
        public Comparison AddWhere(BaseExpression expr1, Enums.ComparisonOperator compareOperator, BaseExpression expr2)
        {
            return this.AddWhere(LogicOperator.And, expr1, compareOperator, expr2);
        }

        /// <summary>
        /// Adds a where comparison expression
        /// </summary>
        /// <param name="logicOperator">THe logical operator</param>
        /// <param name="expr1">Expression 1</param>
        /// <param name="compareOperator">The comparison operator</param>
        /// <param name="expr2">The expression to compare agains</param>
        /// <returns>The comparison</returns>
        public Comparison AddWhere(LogicOperator logicOperator, BaseExpression expr1, Enums.ComparisonOperator compareOperator, BaseExpression expr2)
        {
            Comparison _comparison = new Comparison(logicOperator, expr1, compareOperator, expr2);
            _wheresClauses.Add(_comparison);
            return _comparison;
        }

        /// <summary>
        /// Adds a where comparison expression
        /// </summary>
        /// <param name="clause">A clause to add</param>
        /// <returns>The comparison</returns>
        public Comparison AddWhere(Comparison clause)
        {
            _wheresClauses.Add(clause);
            return clause;
        }


        // Expression values
        protected override string ExpressionValueMSSQL()
        {
            // Every table is written after UPDATE. No tables gives "UPDATE " followed directly by
            // the SET part.
            string _expression = "UPDATE ";

            // Tables
            int i = 0;
            foreach (Table table in _Tables)
            {

                if (i > 0)
                    _expression += ", ";

                _expression += table.ExpressionValue();

                i++;
            }

            // Sets
            if (_Fields.Count > 0)
            {
                // With no fields, no SET part is written at all.
                _expression += " SET ";
                
                i = 0;
                foreach (Field field in _Fields)
                {
                    if (i > 0)
                        _expression += ", ";

                    _expression += field.ExpressionValue();
                    _expression += "=";

                    // Values are read by the same index as fields once any value exists. Having
                    // fewer values than fields throws ArgumentOutOfRangeException, and extra
                    // values are ignored.
                    if (_Values.Count > 0)
                    {
                        _expression += _Values[i].ExpressionValue();
                    }
                    else
                    {
                        // This check always holds inside the loop over fields. With no values,
                        // every field gets "=?". For example, fields a, b give "SET a=?, b=?".
                        if (_Fields.Count > 0)
                        {
                            _expression += this.PlaceHolder;
                        }
                    }

                    i++;
                }
            }

            // Build the wheres clause
            // ***********************
            if (_wheresClauses.Count > 0)
            {
                // Removes any trailing space left by the table or SET part so that exactly one
                // space precedes WHERE.
                _expression = _expression.TrimEnd(' ');
                _expression += " ";
                if (Settings.BuildFormattedStatements)
                    _expression += System.Environment.NewLine;
                _expression += "WHERE ";
                int wi = 0;
                foreach (Comparison ws in _wheresClauses)
                {
                    if (wi > 0)
                    {
                        // The first comparison's operator is skipped. Only Or and And produce a
                        // joining word.
                        switch (ws.LogicOperator)
                        {
                            case TelreVio.Enums.LogicOperator.Or:
                                _expression += " OR ";
                                break;
                            case TelreVio.Enums.LogicOperator.And:
                                _expression += " AND ";
                                break;
                        }
                    }
                    // Parentheses keep each comparison grouped. The joining operators apply left
                    // to right in the order the comparisons were added.
                    _expression = _expression + "(" + ws.Value() + ")";
                    wi += 1;
                }
            }
            return _expression;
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
            return ExpressionValueMSSQL();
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
