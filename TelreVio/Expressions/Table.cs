/*
 * Renders a FROM-clause source in two forms. The source can be a named table, a nested Table, or
 * an expression such as a subquery. The declared form introduces the source with an optional
 * alias, and the reference form names it. The MSSQL overrides hold the logic through two private
 * helpers; SQLite and Access reuse them, and PostgreSQL lowercases plain names. Quoting and the AS
 * keyword come from the static Settings.Provider.
 */
namespace TelreVio.Expressions
{
    public class Table : BaseExpression
    {
        /// <summary>
        /// Holds either a cleaned table-name string or a BaseExpression, and the type tests on it
        /// choose how it is rendered.
        /// </summary>
        private object _expression;
        /// <summary>
        /// An empty string means no alias, and both render helpers test for exactly that.
        /// </summary>
        private string _alias;

        public string Alias
        {
            get { return _alias; }
            set { _alias = value; }
        }

        public object Expression
        {
            get { return _expression; }
            set { _expression = value; }
        }

        private string GetResolvedDeclareValue()
        {
            string returnValue = "";

            // Returns early, so a nested Table contributes its own alias and this instance's alias
            // is never appended.
            if (_expression is Table)
                return ((Table)_expression).DeclareValue();
            // A subquery is wrapped in parentheses, as in the reference form.
            if (_expression is TelreVio.Statements.BaseStatement)
                returnValue = "(" + ((BaseExpression)_expression).DeclareValue() + ")";
            else if (_expression is BaseExpression)
                returnValue = ((BaseExpression)_expression).DeclareValue();
            else
            {
                // A plain name is wrapped in the provider's table qualifiers. ToString is used
                // because the field is typed object.
                returnValue = Settings.Provider.TableStartQualifier() + _expression.ToString() + Settings.Provider.TableEndQualifier();
            }


            // Example: Table("Orders", "o") yields the table start qualifier, Orders and the end
            // qualifier, then a space, the provider's AS keyword, a space, and o inside the alias
            // qualifiers.
            if (_alias != "")
                returnValue += " " +
                Settings.Provider.TableDeclareAsKeyword() + " " +
                Settings.Provider.TableAliasStartQualifier() + _alias + Settings.Provider.TableAliasEndQualifier();

            return returnValue;

        }

        private string GetResolvedExpressionValue()
        {
            // With an alias, only the alias is emitted, so references name the alias instead of
            // the underlying source. It is wrapped in the table qualifiers, not the alias
            // qualifiers.
            if (_alias != "")
                return
                Settings.Provider.TableStartQualifier() + _alias + Settings.Provider.TableEndQualifier();


            if (_expression is Table)
                return ((Table)_expression).ExpressionValue();

            // Expression references get parentheses here, while the declared form adds them only
            // around a subquery.
            if (_expression is BaseExpression)
                return "(" + ((BaseExpression)_expression).ExpressionValue() + ")";
            else
                return Settings.Provider.TableStartQualifier() + _expression.ToString() + Settings.Provider.TableEndQualifier();

        }

        public Table(string table)
        {
            // Names are cleaned by the provider that is active at construction time, before any
            // rendering.
            this._expression = Settings.Provider.CleanTableName(table);
            this._alias = "";
        }

        public Table(string table, string alias)
        {
            this._expression = Settings.Provider.CleanTableName(table);
            this._alias = Settings.Provider.CleanTableName(alias);
        }

        public Table(BaseExpression expression)
        {
            this._expression = expression;
            this._alias = "";
        }

        /// <summary>
        /// Unlike the string overload, this overload stores the alias without CleanTableName.
        /// </summary>
        public Table(BaseExpression expression, string alias)
        {
            this._expression = expression;
            this._alias = alias;
        }

        protected override string DeclareValueMSSQL()
        {
            return GetResolvedDeclareValue();
        }

        protected override string DeclareValueSQLite()
        {
            return this.DeclareValueMSSQL();
        }

        protected override string DeclareValueMSACCESS()
        {
            return this.DeclareValueMSSQL();
        }

        protected override string DeclareValuePostgreSQL()
        {
            // Table names and their aliases are lowercased; a wrapped expression, such as a
            // subquery, keeps its text and its alias.
            return _expression is BaseExpression ? this.DeclareValueMSSQL() : this.DeclareValueMSSQL().ToLower();
        }


        protected override string ExpressionValueMSSQL()
        {
            return GetResolvedExpressionValue();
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
            return _expression is BaseExpression ? this.ExpressionValueMSSQL() : this.ExpressionValueMSSQL().ToLower();
        }
    }
}
