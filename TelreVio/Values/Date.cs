namespace TelreVio.Values
{
    /// <summary>
    /// Represents date Value
    /// </summary>
    public class Date : BaseValue
    {

        /// <summary>
        /// The date value.
        /// </summary>
        private object _value;

        // Constructor

        public Date(System.DateTime value)
        {
            _value = value;
        }

        public Date(int year, int month, int day)
        {
            // Invalid year, month or day values throw here, when the value is created rather than
            // at build time.
            _value = new System.DateTime(year, month, day);
        }

        public Date(Expressions.BaseExpression value)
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
            if (_value is TelreVio.Expressions.BaseExpression)
            {
                _expression = ((TelreVio.Expressions.BaseExpression)_value).ExpressionValue();
            }
            else
            {
                // Writes the date without a time part, for example 2020-01-05 becomes "2020/01/05"
                // between the provider's date qualifiers, whatever the current culture.
                _expression = Settings.Provider.DateValueQualifier()
                    + ((System.DateTime)_value).ToString("yyyy/MM/dd", System.Globalization.CultureInfo.InvariantCulture)
                    + Settings.Provider.DateValueQualifier();
            }
            return _expression;
        }

        /// <summary>
        /// Builds the declare statement for SQLite
        /// </summary>
        /// <returns>Returns the declare of the expression</returns>
        protected override string DeclareValueSQLite()
        {
            string _expression = "";
            if (_value is TelreVio.Expressions.BaseExpression)
            {
                _expression = ((TelreVio.Expressions.BaseExpression)_value).ExpressionValue();
            }
            else
            {
                // SQLite wraps the literal in Datetime() and uses dashes. For example, 2020-01-05
                // becomes Datetime(qualifier 2020-01-05 qualifier).
                _expression = "Datetime("
                    + Settings.Provider.DateValueQualifier() 
                    + ((System.DateTime)_value).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) 
                    + Settings.Provider.DateValueQualifier() 
                    + ")";
            }
            return _expression;
        }
            
        /// <summary>
        /// Builds the declare statement for PostgreSQL
        /// </summary>
        /// <returns>Returns the declare of the expression</returns>
        protected override string DeclareValuePostgreSQL()
        {
            string _expression = "";
            if (_value is TelreVio.Expressions.BaseExpression)
            {
                _expression = ((TelreVio.Expressions.BaseExpression)_value).ExpressionValue();
            }
            else
            {
                // PostgreSQL takes a typed literal with dashes, e.g. DATE '2020-01-05'.
                _expression = "DATE "
                    + Settings.Provider.DateValueQualifier() 
                    + ((System.DateTime)_value).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) 
                    + Settings.Provider.DateValueQualifier();
            }
            return _expression;
        }

        /// <summary>
        /// Builds the declare statement for Microsoft Access
        /// </summary>
        /// <returns>Returns the declare of the expression</returns>
        protected override string DeclareValueMSACCESS()
        {
            // Access uses the slash form built for SQL Server.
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
