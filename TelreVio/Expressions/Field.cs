namespace TelreVio.Expressions
{
    /// <summary>
    /// The expression for a table or view field
    /// </summary>
    public class Field : BaseExpression
    {
        private Table _table;
        private object _expression;
        private string _alias;

        ///<summary>
        ///The table to which the field belongs
        ///</summary>
        public Table Table
        {
            get { return _table; }
            set { _table = value; }
        }

        /// <summary>
        /// Gets or sets the alias of the field
        /// </summary>
        public string Alias
        {
            get { return this._alias; }
            set { this._alias = value; }
        }

        /// <summary>
        /// The expression value of the field 
        /// </summary>
        public object Expression
        {
            get { return _expression; }
            set { _expression = value; }
        }

        /// <summary>
        /// Constructor of the expression
        /// </summary>
        /// <param name="fieldname">The field name</param>
        public Field(string fieldname)
        {
            // The name is cleaned with the provider that is current when the field is created, not
            // the one used at build time.
            _expression = Settings.Provider.CleanFieldName(fieldname);
            this._alias = "";
        }

        /// <summary>
        /// Constructor of the expression
        /// </summary>
        /// <param name="field">The field name</param>
        /// <param name="alias">The field alias</param>
        public Field(string field, string alias)
        {
            _table = null;
            _expression = Settings.Provider.CleanFieldName(field);
            _alias = alias;
        }

        /// <summary>
        /// Constructor of the expression
        /// </summary>
        /// <param name="table">The table name</param>
        /// <param name="field">The field name</param>
        /// <param name="alias">The alias of the field</param>
        public Field(string table, string field, string alias)
        {
            _table = new Table(table);
            _expression = Settings.Provider.CleanFieldName(field);
            // Only this constructor and the expression-with-alias one clean the alias. The
            // field-with-alias constructor stores the alias as given.
            _alias = Settings.Provider.CleanFieldName(alias);
        }

        /// <summary>
        /// Constructor of the expression
        /// </summary>
        /// <param name="expression">The expression</param>
        public Field(BaseExpression expression)
        {
            // Nested expressions are stored as objects. At build time a Field is inlined, and any
            // other expression is wrapped in parentheses.
            _expression = expression;
            this._alias = "";
        }

        /// <summary>
        /// Constructor of the expression
        /// </summary>
        /// <param name="expression">The expression</param>
        /// <param name="alias">The field alias</param>
        public Field(BaseExpression expression, string alias)
        {
            _table = null;
            _expression = expression;
            _alias = Settings.Provider.CleanFieldName(alias);
        }




        // Declare values



        private string GetResolvedDeclareValue()
        {
            string buildedExpression = "";


            //If the expression is a field
            if (_expression is Field)
            {
                buildedExpression = ((Field)_expression).DeclareValue();
            }
            else if (_expression is BaseExpression)
            {
                buildedExpression = "(" + ((BaseExpression)_expression).DeclareValue() + ")";
            }
            else
            {
                // Only plain names reach this point. The table prefix is written only when a table
                // was set, for example table T and field f give T + delimiter + qualified f.
                if (this._table != null)
                {
                    buildedExpression = this._table.ExpressionValue() + Settings.Provider.ObjectDelimiter();
                }
                // Calls ToString on the stored object, so a null name from the constructor throws
                // NullReferenceException here.
                buildedExpression += Settings.Provider.FieldStartQualifier() + this._expression.ToString() + Settings.Provider.FieldEndQualifier();
            }

            // A null alias is not equal to "", so it still appends an AS clause with an empty
            // alias inside it.
            if (_alias != "")
            {
                buildedExpression += " " + Settings.Provider.FieldDeclareAsKeyword() + " " + Settings.Provider.FieldAliasStartQualifier() + _alias + Settings.Provider.FieldAliasEndQualifier();
            }
            return buildedExpression;
        }



        /// <summary>
        /// Expression text never includes the alias. The alias is written only in declare text.
        /// </summary>
        private string GetResolvedExpressionValue()
        {
            string buildedExpression = "";

            // A nested Field returns its own expression text, so its table prefix applies but its
            // alias is dropped.
            if (_expression is Field)
                return ((Field)_expression).ExpressionValue();
            else if (_expression is BaseExpression)
                return "(" + ((BaseExpression)_expression).ExpressionValue() + ")";

            if (this._table != null)
            {
                buildedExpression = this._table.ExpressionValue() + Settings.Provider.ObjectDelimiter();
            }
            buildedExpression += Settings.Provider.FieldStartQualifier() + this._expression.ToString() + Settings.Provider.FieldEndQualifier();
            return buildedExpression;
        }




        protected override string DeclareValueMSSQL()
        {
            return GetResolvedDeclareValue();
        }

        /// <summary>
        /// The expression value for SQLite
        /// </summary>
        /// <returns>The expression</returns>
        protected override string DeclareValueSQLite()
        {
            return this.DeclareValueMSSQL();
        }

        /// <summary>
        /// The expression statement for Microsoft Access
        /// </summary>
        /// <returns>The expression</returns>
        protected override string DeclareValueMSACCESS()
        {
            return this.DeclareValueMSSQL();
        }

        /// <summary>
        /// The declare statement for PostgreSQL
        /// </summary>
        /// <returns>The expression</returns>
        protected override string DeclareValuePostgreSQL()
        {
            return this.DeclareValueMSSQL();
        }



        // Expression values



        /// <summary>
        /// The expression statement for Microsoft SQL Server
        /// </summary>
        /// <returns>The expression</returns>
        protected override string ExpressionValueMSSQL()
        {
            return GetResolvedExpressionValue();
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
    }
}
