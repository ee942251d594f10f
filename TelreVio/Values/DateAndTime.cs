namespace TelreVio.Values
{
    /// <summary>
    /// Represents time Value
    /// </summary>
    public class DateAndTime : BaseValue
    {

        /// <summary>
        /// The datetime value.
        /// </summary>
        private object _value;

        // Constructor

        public DateAndTime(System.DateTime value)
        {
            _value = value;
        }

        public DateAndTime(Expressions.BaseExpression value)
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
            if (_value == null)
            {
                _expression = "NULL";
            }
            else if (_value is TelreVio.Expressions.BaseExpression)
            {
                _expression = ((TelreVio.Expressions.BaseExpression)_value).ExpressionValue();
            }
            else
            {
                // Uses a 24-hour time, for example 2020-01-05 13:04:09 becomes "2020/01/05
                // 13:04:09" between the qualifiers, whatever the current culture.
                _expression  = Settings.Provider.DateValueQualifier() 
                    + ((System.DateTime)_value).ToString("yyyy/MM/dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) 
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

            // A null value can only come from passing a null expression. It becomes NULL.
            if (_value == null)
            {
                _expression = "NULL";
            }
            else if (_value is TelreVio.Expressions.BaseExpression)
            {
              _expression = ((TelreVio.Expressions.BaseExpression)_value).ExpressionValue();
            }
            else
            {
                // SQLite uses dashes inside Datetime(). For example, it produces
                // Datetime(qualifier 2020-01-05 13:04:09 qualifier).
                _expression = "Datetime("
                    + Settings.Provider.DateValueQualifier() 
                    + ((System.DateTime)_value).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) 
                    + Settings.Provider.DateValueQualifier() 
                    + ")";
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

        /// <summary>
        /// Builds the declare statement for PostgreSQL
        /// </summary>
        /// <returns>Returns the declare of the expression</returns>
        protected override string DeclareValuePostgreSQL()
        {
            string _expression = "";

            if (_value == null)
            {
                _expression = "NULL";
            }
            else if (_value is TelreVio.Expressions.BaseExpression)
            {
                _expression = ((TelreVio.Expressions.BaseExpression)_value).ExpressionValue();
            }
            else
            {
                // PostgreSQL takes a typed literal, e.g. TIMESTAMP '2020-01-05 13:04:09'.
                _expression = "TIMESTAMP "
                    + Settings.Provider.DateValueQualifier()
                    + ((System.DateTime)_value).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
                    + Settings.Provider.DateValueQualifier();
            }            
            return _expression;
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
