using System.Collections.Generic;

using TelreVio.Enums;
using TelreVio.Expressions;
using TelreVio.Clauses;

namespace TelreVio.Statements
{
    /// <summary>
    /// A Delete Statement
    /// </summary>
    public class DeleteStatement : BaseStatement
    {
        /// <summary>
        /// The tables in the FROM statement.
        /// </summary>
        protected List<Table> _Tables = new List<Table>();

        /// <summary>
        /// The wheres conditions.
        /// </summary>
        protected List<Comparison> _wheresClauses = new List<Comparison>();
        

        // Constructor
        public DeleteStatement()
        {
        }

        /// <summary>
        /// Adds a table
        /// </summary>
        /// <param name="table">The table to add</param>
        /// <returns>The current array with the added row</returns>
        public DeleteStatement AddTable(Table table)
        {
            _Tables.Add(table);
            return this;
        }

        /// <summary>
        /// Adds a table
        /// </summary>
        /// <param name="table">The table to add</param>
        /// <returns>The current array with the added row</returns>
        public DeleteStatement AddTable(string table)
        {
            _Tables.Add(new Table(table));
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
            // Comparisons added without an explicit operator are joined with AND.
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
            // Returns the new comparison rather than the statement, so the caller can adjust it
            // further but cannot keep chaining on the statement.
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
            // The same clause instance is stored, so later changes to it show up in the built
            // text.
            _wheresClauses.Add(clause);
            return clause;
        }


        // Expression values

        /// <summary>
        /// The expression statement for Microsoft SQL Server
        /// </summary>
        /// <returns>The expression</returns>
        protected override string ExpressionValueMSSQL()
        {
            // Shared by every dialect. A statement with no tables yields just "DELETE FROM ", and
            // one with no where clauses deletes without any condition.
            string _result = "DELETE FROM ";

            // Tables
            // ******
            int i = 0;
            foreach (Table table in _Tables)
            {

                // A comma goes before every table except the first. For example, tables A and B
                // give "DELETE FROM A, B".
                if (i > 0)
                    _result += ", ";

                _result += table.ExpressionValue();

                i++;
            }

            // Build the wheres clause
            // ***********************
            if (_wheresClauses.Count > 0)
            {
                // Trims any trailing spaces and leaves exactly one space, so the WHERE keyword
                // never follows a double space.
                _result = _result.TrimEnd(' ');
                _result += " ";
                if (Settings.BuildFormattedStatements)
                    _result += System.Environment.NewLine;
                _result += "WHERE ";
                int wi = 0;
                foreach (Comparison ws in _wheresClauses)
                {
                    if (wi > 0)
                    {
                        // The logic operator of the first comparison is ignored because nothing
                        // precedes it. Operators other than Or and And add no joining word at all.
                        switch (ws.LogicOperator)
                        {
                            case TelreVio.Enums.LogicOperator.Or:
                                _result += " OR ";
                                break;
                            case TelreVio.Enums.LogicOperator.And:
                                _result += " AND ";
                                break;
                        }
                    }

                    // Each comparison is wrapped in parentheses so that mixing OR and AND follows
                    // the order of addition. For example, a AND b OR c gives "(a) AND (b) OR (c)".
                    _result = _result + "(" + ws.Value() + ")";
                    wi += 1;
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
            // Declare and expression text are the same for a delete statement in every dialect.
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
