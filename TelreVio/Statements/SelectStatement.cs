/*
 * Collects the parts of a SELECT query through chained Add methods and renders them as SQL text.
 * The Add methods only append to per-clause lists or set flags, and the output's clause order is
 * fixed by the builder. There are two builders: the MSSQL form, shared by Access, places Top right
 * after SELECT, while the SQLite form, shared by PostgreSQL, appends it at the end. Both read the
 * static Settings for formatting and delegate each part's text to that part's own rendering
 * methods.
 */
using System.Collections.Generic;

using TelreVio.Enums;
using TelreVio.Clauses;
using TelreVio.Expressions;

namespace TelreVio.Statements
{
    public class SelectStatement : BaseStatement
    {
        protected bool _distinct = false;
        /// <summary>
        /// Holds at most one Top clause. Null means no Top is emitted, and each AddTop call
        /// replaces the earlier value.
        /// </summary>
        protected Top _topClause;

        /// <summary>
        /// The select list is emitted as '*' if requested, then these fields in the order added,
        /// then every Case from _caseClauses. A Case therefore always follows the plain fields,
        /// whatever order they were added in.
        /// </summary>
        protected List<Field> _selectedColumns = new List<Field>();
        protected List<Case> _caseClauses = new List<Case>();
        protected List<Table> _selectedTables = new List<Table>();
        protected List<Join> _joinClauses = new List<Join>();
        /// <summary>
        /// Where and having conditions are joined in list order. Each condition's own LogicOperator
        /// decides the word placed before it, so the first condition's operator is never used.
        /// </summary>
        protected List<Comparison> _wheresClauses = new List<Comparison>();
        protected List<OrderBy> _orderByClauses = new List<OrderBy>();
        protected List<Field> _groupByColumns = new List<Field>();
        protected List<Comparison> _havingClauses = new List<Comparison>();

        public SelectStatement() { }

        public bool Distinct
        {
            get { return _distinct; }
            set { _distinct = value; }
        }

        public SelectStatement AddTop(Top top)
        {
            this._topClause = top;
            return this;
        }

        /// <summary>
        /// Defaults the unit to Records and, like the other overloads, overwrites any earlier Top.
        /// </summary>
        public SelectStatement AddTop(int records)
        {
            return AddTop(records, TopUnitType.Records);
        }
        public SelectStatement AddTop(int Quantity, TopUnitType Unit)
        {
            // Quantity and unit go into a new Top that replaces any earlier one.
            this._topClause = new Top(Quantity, Unit);
            return this;
        }

        /// <summary>
        /// When set, '*' comes first in the select list, and any added fields and cases follow it
        /// after a comma.
        /// </summary>
        protected bool _addAllFields = false;
        public SelectStatement AddAllFields()
        {
            _addAllFields = true;
            return this;
        }

        /// <summary>
        /// Returns the Case rather than the statement, so the chain continues on the Case being
        /// built.
        /// </summary>
        public Case AddCase(Case clause)
        {
            this._caseClauses.Add(clause);
            return clause;
        }

        public Case AddCase(string alias)
        {
            Case clause = new Case(alias);
            this._caseClauses.Add(clause);
            return clause;

        }

        /// <summary>
        /// Add a field in the select statement
        /// </summary>
        /// <param name="field">field to add</param>
        /// <returns></returns>
        public SelectStatement AddField(string field)
        {
            return this.AddField(new Field(field));
        }

        public SelectStatement AddField(Field field)
        {
            this._selectedColumns.Add(field);
            return this;
        }

        /// <summary>
        /// Add a field in the select statement
        /// </summary>
        /// <param name="expr">field to add</param>
        public SelectStatement AddField(BaseExpression expr)
        {
            // Wraps the expression in a new Field before storing it, because the select list holds
            // only Fields.
            return this.AddField(new Field(expr));
        }

        /// <summary>
        /// Add multiple fields in the select statement
        /// </summary>
        /// <param name="fields">fields to add</param>
        public SelectStatement AddFields(params string[] fields)
        {
            foreach (string field in fields)
                this.AddField(new Field(field));

            return this;
        }

        /// <summary>
        /// Add multiple fields in the select statement
        /// </summary>
        /// <param name="expr">fields to add</param>
        public SelectStatement AddFields(params BaseExpression[] expr)
        {
            // Every element is routed through AddField(BaseExpression), so each one is wrapped in
            // a new Field.
            foreach (BaseExpression field in expr)
                this.AddField(field);
            return this;
        }
        /// <summary>
        /// Add a table in the from statement
        /// </summary>
        /// <param name="table">table to add</param>
        public SelectStatement AddTable(string table)
        {
            // The name goes through Table's string constructor, which cleans it with the provider
            // active at add time. A later provider change does not re-clean it.
            _selectedTables.Add(new Table(table));
            return this;
        }

        /// <summary>
        /// Add a table in the from statement
        /// </summary>
        /// <param name="table">table to add</param>
        public SelectStatement AddTable(Table table)
        {
            _selectedTables.Add(table);
            return this;
        }

        /// <summary>
        /// Add a table in the from statement
        /// </summary>
        /// <param name="expr">table to add</param>
        public SelectStatement AddTable(BaseExpression expr)
        {
            // The expression becomes the source of a new Table with an empty alias.
            _selectedTables.Add(new Table(expr));
            return this;
        }

        /// <summary>
        /// Add multiple tables in the from statement
        /// </summary>
        /// <param name="table">tables to add</param>
        public SelectStatement AddTables(params string[] table)
        {
            foreach (string t in table)
                this.AddTable(t);

            return this;
        }

        /// <summary>
        /// Add multiple tables in the from statement
        /// </summary>
        /// <param name="expr">tables to add</param>
        public SelectStatement AddTables(params BaseExpression[] expr)
        {
            // Every element goes through AddTable(BaseExpression), so a Table passed here is
            // wrapped in another Table. The outer Table's declared form returns the inner one's,
            // so the inner alias still appears in FROM.
            foreach (BaseExpression t in expr)
                this.AddTable(t);

            return this;
        }


        /// <summary>
        /// Joins are emitted after FROM in the order they were added.
        /// </summary>
        public SelectStatement AddJoin(Join newJoin)
        {
            this._joinClauses.Add(newJoin);
            return this;
        }


        /// <summary>
        /// Add a new join with the specific join statement
        /// </summary>
        /// <param name="join">join type</param>
        /// <param name="toTable">table to join</param>
        /// <param name="compareClause">clause comparison for the join</param>
        /// <returns></returns>
        public SelectStatement AddJoin(JoinType join, Table toTable, Comparison compareClause)
        {
            this._joinClauses.Add(new Join(join, toTable, compareClause));
            return this;
        }

        /// <summary>
        /// Add a statement in the where clause
        /// </summary>
        /// <param name="field">field to compare</param>
        /// <param name="compareOperator">conpare operator</param>
        /// <param name="expr2">compare value</param>
        /// <returns></returns>
        public Comparison AddWhere(string field, ComparisonOperator compareOperator, BaseExpression expr2)
        {
            // Defaults the connective to And, which only matters when this is not the first where
            // condition.
            return this.AddWhere(LogicOperator.And, new Field(field), compareOperator, expr2);
        }

        public Comparison AddWhere(BaseExpression expr1, ComparisonOperator compareOperator, BaseExpression expr2)
        {
            return this.AddWhere(LogicOperator.And, expr1, compareOperator, expr2);
        }
        /// <summary>
        /// Returns the new Comparison rather than the statement, so the caller can keep it. The
        /// condition goes at the end of the where list.
        /// </summary>
        public Comparison AddWhere(LogicOperator logicOperator, BaseExpression expr1, ComparisonOperator compareOperator, BaseExpression expr2)
        {
            Comparison clause = new Comparison(logicOperator, expr1, compareOperator, expr2);
            this._wheresClauses.Add(clause);

            return clause;
        }

        /// <summary>
        /// Stores an already built condition as is; its own LogicOperator becomes the connective
        /// when it is not first.
        /// </summary>
        public Comparison AddWhere(Comparison clause)
        {
            this._wheresClauses.Add(clause);
            return clause;
        }

        public SelectStatement AddOrderBy(OrderBy clause)
        {
            this._orderByClauses.Add(clause);
            return this;
        }

        /// <summary>
        /// Add a new order by in the order by statement
        /// </summary>
        /// <param name="field">field to order with</param>
        /// <param name="order">sorting type</param>
        public SelectStatement AddOrderBy(string field, SortingType order)
        {
            return this.AddOrderBy(new Field(field), order);
        }

        /// <summary>
        /// Add a new order by in the order by statement
        /// </summary>
        /// <param name="field">field to order with</param>
        /// <param name="order">sorting type</param>
        public SelectStatement AddOrderBy(Field field, SortingType order)
        {
            this._orderByClauses.Add(new OrderBy(field, order));
            return this;
        }

        /// <summary>
        /// Add a field in the group by statement
        /// </summary>
        /// <param name="field">field to group</param>
        public SelectStatement AddGroupBy(string field)
        {
            return this.AddGroupBy(new Field(field));
        }

        /// <summary>
        /// Add multiple fields in the group by statement
        /// </summary>
        /// <param name="fields">fields to group</param>
        public SelectStatement AddGroupBy(params string[] fields)
        {
            // Each string resolves to the single-string overload, because C# prefers a match in
            // normal form over a params expansion, so this method does not call itself.
            foreach (string field in fields)
                this.AddGroupBy(field);

            return this;
        }

        /// <summary>
        /// Add a field in the group by statement
        /// </summary>
        /// <param name="field">field to group</param>
        public SelectStatement AddGroupBy(Field field)
        {
            this._groupByColumns.Add(field);
            return this;
        }

        /// <summary>
        /// Add a field in the group by statement
        /// </summary>
        /// <param name="expr">field to group</param>
        public SelectStatement AddGroupBy(BaseExpression expr)
        {
            // The expression is always wrapped in a new Field before it joins the group by list.
            this.AddGroupBy(new Field(expr));
            return this;
        }

        /// <summary>
        /// Add multiple fields in the group by statement
        /// </summary>
        /// <param name="expr">fields to group</param>
        public SelectStatement AddGroupBy(params BaseExpression[] expr)
        {
            // Elements resolve to AddGroupBy(BaseExpression) by their static type, so each one is
            // wrapped in a new Field.
            foreach (BaseExpression field in expr)
                this.AddGroupBy(field);

            return this;
        }

        /// <summary>
        /// Add a statement in the having clause
        /// </summary>
        /// <param name="expr1">field to compare</param>
        /// <param name="compareOperator">conpare operator</param>
        /// <param name="expr2">compare value</param>
        /// <returns></returns>
        public Comparison AddHaving(BaseExpression expr1, ComparisonOperator compareOperator, BaseExpression expr2)
        {
            return this.AddHaving(LogicOperator.And, expr1, compareOperator, expr2);
        }

        public Comparison AddHaving(string field, ComparisonOperator compareOperator, BaseExpression expr2)
        {
            return this.AddHaving(LogicOperator.And, new Field(field), compareOperator, expr2);
        }
        /// <summary>
        /// Conditions are only stored here. The check that GROUP BY is present runs when the text
        /// is built, so adding a having condition before any group by column is allowed.
        /// </summary>
        public Comparison AddHaving(LogicOperator logicalOperator, BaseExpression expr1, ComparisonOperator compareOperator, BaseExpression expr2)
        {
            Comparison clause = new Comparison(logicalOperator, expr1, compareOperator, expr2);
            this._havingClauses.Add(clause);

            return clause;
        }

        public Comparison AddHaving(Comparison clause)
        {
            this._havingClauses.Add(clause);
            return clause;
        }

        /// <summary>
        /// Builds the text clause by clause in a fixed order: SELECT, optional DISTINCT and Top,
        /// the select list, FROM, joins, WHERE, GROUP BY, HAVING, ORDER BY. A clause whose list is
        /// empty is left out entirely.
        /// </summary>
        protected override string ExpressionValueMSSQL()
        {
            string buildedString = "";
            if (Settings.BuildFormattedStatements)
                buildedString += System.Environment.NewLine;
            buildedString += "SELECT ";


            if (_distinct)
                buildedString += "DISTINCT ";

            // The MSSQL form places the Top text between DISTINCT and the columns, followed by a
            // space.
            if (_topClause != null)
                buildedString += _topClause.Value() + " ";

            if (_addAllFields)
                buildedString += "*, ";

            // Every item is appended with ', ', and the Trim and TrimEnd(',') after the loops drop
            // the last separator. For example, 'SELECT a, b, ' becomes 'SELECT a, b'. With no
            // items the result is just 'SELECT'.
            foreach (BaseExpression field in _selectedColumns)
                buildedString += field.DeclareValue() + ", ";

            foreach (Case c in _caseClauses)
            {
                if (Settings.BuildFormattedStatements)
                    buildedString += System.Environment.NewLine + "\t";

                buildedString += c.Value() + ", ";
            }

            // remove the last ',' if any
            buildedString = buildedString.Trim().TrimEnd(',');

            // TrimEnd(' ') plus one space leaves exactly one space before the keyword, whether or
            // not the previous part ended with one. The same pattern opens each later clause.
            if (_selectedTables.Count > 0)
            {
                // remove the last ' ' if any
                buildedString = buildedString.TrimEnd(' ') + " ";
                // With formatting on, this clause and each later one start on their own line, and
                // the break comes after the separating space.
                if (Settings.BuildFormattedStatements)
                    buildedString += System.Environment.NewLine;

                buildedString += "FROM ";
                // Tables use their declared form, so an aliased table reads as its qualified name,
                // the provider's AS keyword and the alias.
                foreach (Table table in _selectedTables)
                    buildedString += table.DeclareValue() + ", ";

                // remove the last ',' if any
                buildedString = buildedString.Trim().TrimEnd(',');
            }

            // Joins are separated by a single space with no comma, and each Join renders its own
            // text.
            if (_joinClauses.Count > 0)
            {
                // remove the last ' ' if any
                buildedString = buildedString.TrimEnd(' ');

                foreach (Join clause in _joinClauses)
                {
                    buildedString += ' ';
                    if (Settings.BuildFormattedStatements)
                        buildedString += System.Environment.NewLine;

                    buildedString += clause.Value();
                }
            }

            // WHERE follows the joins; with no FROM and no joins it follows the select list
            // directly.
            if (_wheresClauses.Count > 0)
            {
                // remove the last ' ' if any
                buildedString = buildedString.TrimEnd(' ') + " ";

                if (Settings.BuildFormattedStatements)
                    buildedString += System.Environment.NewLine;

                buildedString += "WHERE ";
                int i = 0;
                // The connective printed before a condition comes from that condition, not from
                // the one before it. For example, A(And), B(Or), C(And) yields '(A) OR (B) AND
                // (C)', which SQL evaluates as (A) OR ((B) AND (C)) because AND binds tighter.
                foreach (Comparison clause in _wheresClauses)
                {
                    if (i > 0)
                    {
                        switch (clause.LogicOperator)
                        {
                            case LogicOperator.And:
                                buildedString += " AND ";
                                break;
                            case LogicOperator.Or:
                                buildedString += " OR ";
                                break;
                        }
                    }

                    // Every condition is wrapped in parentheses so its own operators cannot mix
                    // with the AND/OR that joins it to the others.
                    buildedString += "(" + clause.Value() + ")";
                    i++;
                }
            }

            if (_groupByColumns.Count > 0)
            {
                // remove the last ' ' if any
                buildedString = buildedString.TrimEnd(' ') + " ";

                if (Settings.BuildFormattedStatements)
                    buildedString += System.Environment.NewLine;

                buildedString += "GROUP BY ";
                // Group by columns use their reference form (ExpressionValue), unlike the select
                // list, which uses the declared form.
                foreach (BaseExpression column in _groupByColumns)
                    buildedString += column.ExpressionValue() + ", ";

                // remove the last ',' if any
                buildedString = buildedString.Trim().TrimEnd(',');
            }

            if (_havingClauses.Count > 0)
            {
                // HAVING without any GROUP BY column throws here at build time, not when AddHaving
                // is called, and the partly built string is discarded.
                if (_groupByColumns.Count == 0)
                    throw new System.Exception("Having statement was set without Group By");

                // remove the last ' ' if any
                buildedString = buildedString.TrimEnd(' ') + " ";

                if (Settings.BuildFormattedStatements)
                    buildedString += System.Environment.NewLine;

                buildedString += "HAVING ";
                int i = 0;
                foreach (Comparison clause in _havingClauses)
                {
                    if (i > 0)
                    {
                        switch (clause.LogicOperator)
                        {
                            case LogicOperator.And:
                                buildedString += " AND ";
                                break;
                            case LogicOperator.Or:
                                buildedString += " OR ";
                                break;
                        }
                    }
                    buildedString += "(" + clause.Value() + ")";
                    i++;
                }
            }

            // ORDER BY is the last clause in the MSSQL form; nothing is appended after it.
            if (_orderByClauses.Count > 0)
            {
                // remove the last ' ' if any
                buildedString = buildedString.TrimEnd(' ') + " ";

                if (Settings.BuildFormattedStatements)
                    buildedString += System.Environment.NewLine;

                buildedString += "ORDER BY ";
                foreach (OrderBy clause in _orderByClauses)
                    buildedString += clause.Value() + ", ";

                // remove the last ',' if any
                buildedString = buildedString.Trim().TrimEnd(',');
            }

            return buildedString;
        }
        /// <summary>
        /// The SQLite and PostgreSQL declared forms reuse the SQLite builder, so a nested select
        /// keeps the trailing Top placement in those dialects.
        /// </summary>
        protected override string DeclareValueSQLite()
        {
            return this.ExpressionValueSQLite();
        }
        /// <summary>
        /// The MSSQL declared form is the MSSQL builder's output, with Top right after SELECT.
        /// </summary>
        protected override string DeclareValueMSSQL()
        {
            return this.ExpressionValueMSSQL();
        }
        protected override string DeclareValuePostgreSQL()
        {
            return this.ExpressionValueSQLite();
        }

        /// <summary>
        /// Follows the same steps and order as the MSSQL builder, except that Top is left out of
        /// the head and appended after ORDER BY as the last part. Changes to the shared steps must
        /// be made in both builders.
        /// </summary>
        protected override string ExpressionValueSQLite()
        {
            string buildedString = "";
            if (Settings.BuildFormattedStatements)
                buildedString += System.Environment.NewLine;
            buildedString += "SELECT ";

            if (_distinct)
                buildedString += "DISTINCT ";

            if (_addAllFields)
                buildedString += "*, ";

            foreach (BaseExpression field in _selectedColumns)
                buildedString += field.DeclareValue() + ", ";

            foreach (Case c in _caseClauses)
            {
                if (Settings.BuildFormattedStatements)
                    buildedString += System.Environment.NewLine + "\t";

                buildedString += c.Value() + ", ";
            }

            // remove the last ',' if any
            buildedString = buildedString.Trim().TrimEnd(',');

            if (_selectedTables.Count > 0)
            {
                // remove the last ' ' if any
                buildedString = buildedString.TrimEnd(' ') + " ";
                if (Settings.BuildFormattedStatements)
                    buildedString += System.Environment.NewLine;

                buildedString += "FROM ";
                foreach (Table table in _selectedTables)
                    buildedString += table.DeclareValue() + ", ";

                // remove the last ',' if any
                buildedString = buildedString.Trim().TrimEnd(',');
            }

            if (_joinClauses.Count > 0)
            {
                // remove the last ' ' if any
                buildedString = buildedString.TrimEnd(' ');

                foreach (Join clause in _joinClauses)
                {
                    buildedString += ' ';
                    if (Settings.BuildFormattedStatements)
                        buildedString += System.Environment.NewLine;

                    buildedString += clause.Value();
                }
            }

            if (_wheresClauses.Count > 0)
            {
                // remove the last ' ' if any
                buildedString = buildedString.TrimEnd(' ') + " ";

                if (Settings.BuildFormattedStatements)
                    buildedString += System.Environment.NewLine;

                buildedString += "WHERE ";
                int i = 0;
                foreach (Comparison clause in _wheresClauses)
                {
                    if (i > 0)
                    {
                        switch (clause.LogicOperator)
                        {
                            case LogicOperator.And:
                                buildedString += " AND ";
                                break;
                            case LogicOperator.Or:
                                buildedString += " OR ";
                                break;
                        }
                    }
                    buildedString += "(" + clause.Value() + ")";
                    i++;
                }
            }

            if (_groupByColumns.Count > 0)
            {
                // remove the last ' ' if any
                buildedString = buildedString.TrimEnd(' ') + " ";

                if (Settings.BuildFormattedStatements)
                    buildedString += System.Environment.NewLine;

                buildedString += "GROUP BY ";
                foreach (BaseExpression column in _groupByColumns)
                    buildedString += column.ExpressionValue() + ", ";

                // remove the last ',' if any
                buildedString = buildedString.Trim().TrimEnd(',');
            }
            if (_havingClauses.Count > 0)
            {
                if (_groupByColumns.Count == 0)
                    throw new System.Exception("Having statement was set without Group By");

                // remove the last ' ' if any
                buildedString = buildedString.TrimEnd(' ') + " ";

                if (Settings.BuildFormattedStatements)
                    buildedString += System.Environment.NewLine;

                buildedString += "HAVING ";
                int i = 0;
                foreach (Comparison clause in _havingClauses)
                {
                    if (i > 0)
                    {
                        switch (clause.LogicOperator)
                        {
                            case LogicOperator.And:
                                buildedString += " AND ";
                                break;
                            case LogicOperator.Or:
                                buildedString += " OR ";
                                break;
                        }
                    }
                    buildedString += "(" + clause.Value() + ")";
                    i++;
                }
            }

            if (_orderByClauses.Count > 0)
            {
                // remove the last ' ' if any
                buildedString = buildedString.TrimEnd(' ') + " ";

                if (Settings.BuildFormattedStatements)
                    buildedString += System.Environment.NewLine;

                buildedString += "ORDER BY ";
                foreach (OrderBy clause in _orderByClauses)
                    buildedString += clause.Value() + ", ";

                // remove the last ',' if any
                buildedString = buildedString.Trim().TrimEnd(',');
            }

            // Top goes after every other clause, on its own line when formatting is on, and its
            // text comes wholly from the Top clause.
            if (_topClause != null)
            {
                buildedString = buildedString.TrimEnd(' ') + " ";

                if (Settings.BuildFormattedStatements)
                    buildedString += System.Environment.NewLine;
                

                buildedString += _topClause.Value();
            }
            return buildedString;
        }
        /// <summary>
        /// Access shares the MSSQL builder for both forms, including the leading Top.
        /// </summary>
        protected override string DeclareValueMSACCESS()
        {
            return this.DeclareValueMSSQL();
        }

        protected override string ExpressionValueMSACCESS()
        {
            return this.ExpressionValueMSSQL();
        }
        /// <summary>
        /// PostgreSQL shares the SQLite builder, including the trailing Top.
        /// </summary>
        protected override string ExpressionValuePostgreSQL()
        {
            return this.ExpressionValueSQLite();
        }
    }
}
