/*
 * Builds a conditional column expression from ordered WHEN/THEN pairs and an optional ELSE,
 * labelled with an alias. AddWhen appends a condition and its result to two parallel lists in one
 * call, so the same index pairs them when rendering; each builder returns the Case for chaining.
 * MSSQL renders "alias = CASE ... END", SQLite and PostgreSQL render "CASE ... END AS alias", and
 * MS Access renders a SWITCH call with condition/result argument pairs. When
 * Settings.BuildFormattedStatements is set, a line break and two tabs precede each WHEN, the ELSE
 * and END.
 */
using System;
using System.Collections.Generic;
using TelreVio.Expressions;


namespace TelreVio.Clauses
{
    public class Case : BaseClause
    {
        #region Props
        /// <summary>
        /// Parallel to _thenExpressions: entry i of each belongs to the same WHEN. Only
        /// AddWhen(Comparison, ...) adds to them, and it always adds to both.
        /// </summary>
        private List<Comparison> _whenClause = new List<Comparison>();

        private List<BaseExpression> _thenExpressions = new List<BaseExpression>();

        /// <summary>
        /// Null means no ELSE branch is rendered.
        /// </summary>
        private BaseExpression _elseExpression;

        private string _alias;
        public string Alias
        {
            get { return _alias; }
            set { _alias = value; }
        }
        #endregion

        #region Create
        public Case(string alias)
        {
            this._alias = alias;
        }
        #endregion

        #region Add Clause

        /// <summary>
        /// A second call replaces the earlier ELSE expression.
        /// </summary>
        public Case AddElse(BaseExpression elseExpression)
        {
            this._elseExpression = elseExpression;
            return this;
        }

        /// <summary>
        /// The Or operator given to the new Comparison is not read when it renders as a WHEN
        /// condition, since Comparison only reads its sub-clauses' operators.
        /// </summary>
        public Case AddWhen(string field, TelreVio.Enums.ComparisonOperator compareOperator, BaseExpression expr2, BaseExpression thenExpression)
        {
            return AddWhen(new Comparison(TelreVio.Enums.LogicOperator.Or, new Field(field), compareOperator, expr2), thenExpression);
        }

        public Case AddWhen(BaseExpression expr1, TelreVio.Enums.ComparisonOperator compareOperator, BaseExpression expr2, BaseExpression thenExpression)
        {
            return AddWhen(new Comparison(TelreVio.Enums.LogicOperator.Or, expr1, compareOperator, expr2), thenExpression);
        }

        public Case AddWhen(Comparison whenClause, BaseExpression thenExpression)
        {
            this._whenClause.Add(whenClause);
            this._thenExpressions.Add(thenExpression);
            return this;
        }

        #endregion

        #region value
        /// <summary>
        /// Example: alias X, one condition c with result t, ELSE e and formatting off give "X =
        /// CASE WHEN c THEN t ELSE e END". Here X is wrapped in the provider's alias qualifiers.
        /// </summary>
        protected override string ValueMSSQL()
        {
            string caseStr = Settings.Provider.FieldAliasStartQualifier() + this._alias + Settings.Provider.FieldAliasEndQualifier() + " = CASE";
            int index = 0;

            foreach (Comparison c in this._whenClause)
            {
                caseStr += " ";

                if (Settings.BuildFormattedStatements)
                {
                    caseStr += System.Environment.NewLine + "\t\t";
                }

                caseStr += "WHEN " + c.Value() + " THEN " + this._thenExpressions[index].ExpressionValue();

                index++;
            }


            if (this._elseExpression != null)
            {
                caseStr += " ";

                if (Settings.BuildFormattedStatements)
                {
                    caseStr += System.Environment.NewLine + "\t\t";
                }

                caseStr += "ELSE " + this._elseExpression.ExpressionValue();
            }

            caseStr += " ";

            if (Settings.BuildFormattedStatements)
            {
                caseStr += System.Environment.NewLine + "\t\t";
            }

            caseStr += "END";

            return caseStr;
        }

        /// <summary>
        /// Walks the pairs like the MSSQL form, but the alias follows END with AS, e.g. "CASE WHEN
        /// c THEN t END AS X".
        /// </summary>
        protected override string ValueSQLite()
        {
            string caseStr = "CASE";
            int index = 0;

            foreach (Comparison c in this._whenClause)
            {
                caseStr += " ";
                
                if (Settings.BuildFormattedStatements)
                {
                    caseStr += System.Environment.NewLine + "\t\t";
                }

                caseStr += "WHEN " + c.Value() + " THEN " + this._thenExpressions[index].ExpressionValue();
                
                index++;
            }


            if (this._elseExpression != null)
            {
                caseStr += " ";

                if (Settings.BuildFormattedStatements)
                {
                    caseStr += System.Environment.NewLine + "\t\t";
                }

                caseStr += "ELSE " + this._elseExpression.ExpressionValue();
            }

            caseStr += " ";

            if (Settings.BuildFormattedStatements)
            {
                caseStr += System.Environment.NewLine + "\t\t";
            }

            caseStr += "END AS " + Settings.Provider.FieldAliasStartQualifier() + this._alias + Settings.Provider.FieldAliasEndQualifier();

            return caseStr;
        }

        /// <summary>
        /// Each pair becomes two SWITCH arguments. Example: pairs (c1, t1), (c2, t2) and ELSE e
        /// give "SWITCH(c1, t1, c2, t2, 1=1, e) AS X".
        /// </summary>
        protected override string ValueMSACCESS()
        {
            string caseStr = "SWITCH(";
            int index = 0;

            foreach (Comparison c in this._whenClause)
            {
                caseStr += c.Value() + ", " + this._thenExpressions[index].ExpressionValue() + ", ";
                index++;
            }

            // Removes the ", " left after the last pair. Spaces are trimmed first so that the
            // comma is at the end when the second trim runs.
            caseStr = caseStr.TrimEnd(' ');
            caseStr = caseStr.TrimEnd(',');

            if (this._elseExpression != null)
            {
                // 1=1 is always true, so this final pair acts as the ELSE when no earlier
                // condition matched.
                caseStr += ", 1=1, " + this._elseExpression.ExpressionValue();
            }

            caseStr = caseStr + ") AS " + Settings.Provider.FieldAliasStartQualifier() + this._alias + Settings.Provider.FieldAliasEndQualifier();

            return caseStr;
        }

        protected override string ValuePostgreSQL()
        {
            return this.ValueSQLite();
        }
        #endregion
    }
}
