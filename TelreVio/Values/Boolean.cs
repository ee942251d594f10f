namespace TelreVio.Values
{
    /// <summary>
    /// Represents boolean Value
    /// </summary>
    public class Boolean : BaseValue
    {

        /// <summary>
        /// The boolean value.
        /// </summary>
        private object _value;

        // Constructor

        public Boolean(bool value)
        {
            // Stores the value boxed. The else branch casts it back to bool.
            _value = value;
        }

        /// <summary>
        /// Accepts an expression so that a computed condition can stand where a literal would go.
        /// </summary>
        public Boolean(Expressions.BaseExpression value)
        {
            _value = value;
        }
        
        
        // Declare values

        /// <summary>
        /// Builds the declare statement for Microsoft SQL Server
        /// </summary>
        /// <returns>Returns the declare of the expression</returns>
        protected override string DeclareValueMSSQL()
        {
            string _expression = "";
            // An expression value is written as its expression text, not its declare text, and
            // without parentheses.
            if (_value is TelreVio.Expressions.BaseExpression)
            {
                _expression = ((TelreVio.Expressions.BaseExpression)_value).ExpressionValue();
            }
            else
            {
                // Booleans are written as 1 or 0 in every dialect, because the other dialects
                // delegate here.
                _expression = (bool)_value == true ? "1" : "0";
            }
            return _expression;
        }

        /// <summary>
        /// Builds the declare statement for  SQLite
        /// </summary>
        /// <returns>Returns the declare of the expression</returns>
        protected override string DeclareValueSQLite()
        {
            return this.DeclareValueMSSQL();
        }

        /// <summary>
        /// Builds the declare statement for Microsoft Access
        /// </summary>
        /// <returns>Returns the declare of the expression</returns>
        protected override string DeclareValueMSACCESS()
        {
            return this.DeclareValueMSSQL();
        }

        /// <summary>
        /// Builds the declare statement for PostgreSQL
        /// </summary>
        /// <returns>Returns the declare of the expression</returns>
        protected override string DeclareValuePostgreSQL()
        {
            return this.DeclareValueMSSQL();
        }



        // Expression values


        /// <summary>
        /// Builds the expression statement for Microsoft SQL Server
        /// </summary>
        /// <returns>Returns the expression</returns>
        protected override string ExpressionValueMSSQL()
        {
            return this.DeclareValueMSSQL();
        }

        /// <summary>
        /// Builds the expression statement for SQLite
        /// </summary>
        /// <returns>Returns the expression</returns>
        protected override string ExpressionValueSQLite()
        {
            return this.DeclareValueSQLite();
        }

        /// <summary>
        /// Builds the expression statement for Microsoft Access
        /// </summary>
        /// <returns>Returns the expression</returns>
        protected override string ExpressionValueMSACCESS()
        {
            return this.DeclareValueMSACCESS();
        }

        /// <summary>
        /// Builds the expression statement for PostgreSQL
        /// </summary>
        /// <returns>Returns the expression</returns>
        protected override string ExpressionValuePostgreSQL()
        {
            return this.DeclareValuePostgreSQL();
        }
    }
}
