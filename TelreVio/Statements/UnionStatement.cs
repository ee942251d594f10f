using System.Collections.Generic;

using TelreVio.Enums;

namespace TelreVio.Statements
{
    /// <summary>
    /// Represents a Union Statement
    /// </summary>
    public class UnionStatement : BaseStatement
    {
        /// <summary>
        /// Represents a collection of Union Types
        /// </summary>
        protected List<UnionType> _UnionTypes = new List<UnionType>();
        
        /// <summary>
        /// Represents a collection of Select Statements
        /// </summary>
        protected List<SelectStatement> _Statements = new List<SelectStatement>();
        

        // Constructor

        //New with 2 Select Statements
        public UnionStatement(SelectStatement stmt1, UnionType type, SelectStatement stmt2)
        {
            // The type is recorded for the first statement too, so _UnionTypes[i] lines up with
            // _Statements[i]. The first entry is never read.
            _UnionTypes.Add(type);
            _Statements.Add(stmt1);

            _UnionTypes.Add(type);
            _Statements.Add(stmt2);
        }

        //Empty constructor
        public UnionStatement()
        {
        }


        // Public functions

        public UnionStatement AddStatement(UnionType type, SelectStatement stmt)
        {
            // The type given here decides how this statement joins the one before it.
            _UnionTypes.Add(type);
            _Statements.Add(stmt);
            return this;
        }


        // Expression values

        protected override string ExpressionValueMSSQL()
        {
            // With no statements the result is an empty string. With one statement the text is
            // that select alone, followed by a trailing space.
            string _expression = "";

            int i = 0;
            // The loop variable is not used. Elements are read by index i, so both lists must be
            // the same length.
            foreach (SelectStatement stmt in _Statements)
            {
                if (i == 0)
                {
                    // Each nested select is built with the current global provider. Its plain
                    // Build call does not change that provider.
                    _expression = _expression + _Statements[i].Build();
                    _expression = _expression.TrimEnd(' ') + " ";
                }
                else
                {
                    _expression = _expression.TrimEnd(' ') + " ";
                    if (Settings.BuildFormattedStatements)
                        _expression += System.Environment.NewLine;
                    // A union type other than All or Distinct writes no keyword, which leaves two
                    // selects with nothing joining them.
                    switch (_UnionTypes[i])
                    {
                        case UnionType.All:
                            _expression += "UNION ALL ";
                            break;
                        case UnionType.Distinct:
                            _expression += "UNION ";
                            break;
                    }

                    // Keeps exactly one space between the UNION keyword and the next select.
                    _expression = _expression.TrimEnd(' ') + " ";
                    if (Settings.BuildFormattedStatements)
                        _expression += System.Environment.NewLine;
                    _expression += _Statements[i].Build();

                }
                i += 1;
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
        /// The expression statement for Microsoft Access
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
