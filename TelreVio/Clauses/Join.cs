/*
 * Renders a join to a target table with one or more ON conditions, identically for all dialects.
 * Both constructors seed the condition list with one Comparison, and AddComparisonClause appends
 * more. Rendering writes the join keyword, the table's DeclareValue() form and each condition in
 * parentheses. Every condition after the first is preceded by its own logic operator.
 */
using System;
using System.Collections.Generic;
using TelreVio.Enums;
using TelreVio.Expressions;

namespace TelreVio.Clauses
{
    public class Join : BaseClause
    {
        #region Props
        private JoinType JoinType;
        private Table ToTable;
        private List<Comparison> _comparisonClauses = new List<Comparison>();
        #endregion

        #region Create
        /// <summary>
        /// The seeded condition gets And, which is not read because the first condition has no
        /// preceding operator.
        /// </summary>
        public Join(JoinType join, Table toTable, BaseExpression fromExpression, ComparisonOperator @operator, BaseExpression toExpression)
        {
            this.JoinType = join;
            this.ToTable = toTable;
            this._comparisonClauses.Add(new Comparison(LogicOperator.And, fromExpression, @operator, toExpression));
        }

        public Join(JoinType join, Table toTable, Comparison comparisonClause)
        {
            this.JoinType = join;
            this.ToTable = toTable;
            this._comparisonClauses.Add(comparisonClause);
        }
        #endregion

        #region Add Clause

        /// <summary>
        /// Returns the clause passed in, so sub-clauses can still be added to it after it is
        /// registered.
        /// </summary>
        public Comparison AddComparisonClause(Comparison clause)
        {
            this._comparisonClauses.Add(clause);

            return clause;
        }

        #endregion

        #region value
        protected override string ValueMSSQL()
        {
            string joinStr = "";
            // OuterJoin maps to FULL OUTER JOIN; a JoinType not listed leaves the keyword empty.
            switch (this.JoinType)
            {
                case JoinType.InnerJoin:
                    joinStr = "INNER JOIN ";
                    break;

                case JoinType.OuterJoin:
                    joinStr = "FULL OUTER JOIN ";
                    break;

                case JoinType.LeftJoin:
                    joinStr = "LEFT JOIN ";
                    break;

                case JoinType.RightJoin:
                    joinStr = "RIGHT JOIN ";
                    break;
            }

            joinStr += this.ToTable.DeclareValue() + " ON ";

            int index = 0;
            foreach (Comparison c in this._comparisonClauses)
            {
                // The first condition's logic operator is skipped. Example: a = b, then c = d with
                // And, gives "INNER JOIN T ON (a = b) AND (c = d)", where T is the table's declare
                // form.
                if (index > 0)
                {
                    switch (c.LogicOperator)
                    {
                        case LogicOperator.And:
                            joinStr += " AND ";
                            break;

                        case LogicOperator.Or:
                            joinStr += " OR ";
                            break;
                    }
                }

                joinStr += "(" + c.Value() + ")";
                index++;
            }

            return joinStr;
        }

        protected override string ValueSQLite()
        {
            return this.ValueMSSQL();
        }

        protected override string ValueMSACCESS()
        {
            return this.ValueMSSQL();
        }

        protected override string ValuePostgreSQL()
        {
            return this.ValueMSSQL();
        }
        #endregion
    }
}
