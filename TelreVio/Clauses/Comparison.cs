/*
 * Represents one comparison plus a list of sub-comparisons appended after it with AND or OR.
 * Rendering is the same for every dialect. The comparison itself comes from
 * BaseClause.CreateComparisonClause, then each sub-clause is appended in parentheses after its own
 * logic operator. A comparison's own logic operator is read only when it sits in another
 * comparison's SubClauses or follows the first condition of a Join.
 */
using System;
using System.Collections.Generic;
using TelreVio.Enums;
using TelreVio.Expressions;
using TelreVio.Values;

namespace TelreVio.Clauses
{
    public class Comparison : BaseClause
    {
        #region Props
        private LogicOperator m_LogicOperator;
        public LogicOperator LogicOperator 
        { 
            get 
            { 
                return m_LogicOperator; 
            } 
        }

        private BaseExpression m_expr1;

        private ComparisonOperator m_ComparisonOperator;
        public ComparisonOperator ComparisonOperator 
        { 
            get 
            { 
                return m_ComparisonOperator; 
            } 
        }

        private BaseExpression m_expr2;

        /// <summary>
        /// Internal so other classes in the assembly can read it; AddSubClause fills it in
        /// insertion order.
        /// </summary>
        internal List<Comparison> SubClauses;
        #endregion

        #region Create
        public Comparison(LogicOperator logicOperator, BaseExpression expr1, ComparisonOperator firstCompareOperator, BaseExpression expr2)
        {
            this.m_LogicOperator = logicOperator;

            this.m_expr1 = expr1;
            this.m_ComparisonOperator = firstCompareOperator;
            this.m_expr2 = expr2;

            this.SubClauses = new List<Comparison>();
        }
        #endregion

        #region Add subclause
        public Comparison AddSubClause(LogicOperator logicOperator, string field, ComparisonOperator compareOperator, BaseExpression expr2)
        {
            return this.AddSubClause(logicOperator, new Field(field), compareOperator, expr2);
        }

        /// <summary>
        /// Reuses this comparison's left expression, e.g. a = 1 followed by a = 2 on the same
        /// field.
        /// </summary>
        public Comparison AddSubClause(LogicOperator logicOperator, ComparisonOperator compareOperator, BaseExpression expr2)
        {
            return this.AddSubClause(logicOperator, this.m_expr1, compareOperator, expr2);
        }

        /// <summary>
        /// Returns the new sub-clause, not this. A chained call therefore nests under the new one
        /// and renders inside its parentheses.
        /// </summary>
        public Comparison AddSubClause(LogicOperator logicOperator, BaseExpression expr1, ComparisonOperator compareOperator, BaseExpression expr2)
        {
            Comparison comparison = new Comparison(logicOperator, expr1, compareOperator, expr2);

            this.SubClauses.Add(comparison);

            return comparison;
        }
        #endregion

        #region value
        /// <summary>
        /// Example: a = 1 with sub-clauses (And, b = 2) and (Or, c = 3) gives "a = 1 AND (b = 2) OR
        /// (c = 3)". No parentheses wrap the result as a whole.
        /// </summary>
        protected override string ValueMSSQL()
        {
            string clause = CreateComparisonClause(this.m_expr1, this.m_ComparisonOperator, this.m_expr2);

            foreach (Comparison subClause in this.SubClauses)
            {
                switch (subClause.LogicOperator)
                {
                    case LogicOperator.And:
                        clause += " AND ";
                        break;

                    case LogicOperator.Or:
                        clause += " OR ";
                        break;
                }

                clause += "(" + subClause.Value() + ")";
            }

            return clause;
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
