/*
 * Base for every SQL clause builder. Value() reads the dialect from Settings.Provider on each call
 * and dispatches to one of four abstract per-dialect renderers that a subclass supplies.
 * CreateComparisonClause is a shared helper for subclasses that renders "left operator right"
 * text. All four of its dialect branches end in the MSSQL builder, so comparison text is the same
 * for every dialect. The dialect is read at render time rather than stored, so one clause object
 * renders differently if the provider changes between calls.
 */
using System;
using TelreVio.Expressions;
using TelreVio.Values;
using TelreVio.Enums;

namespace TelreVio.Clauses
{
    public abstract class BaseClause
    {
        #region Value()
        /// <summary>
        /// Every subclass must implement all four renderers; a dialect that shares another's syntax
        /// can forward to it.
        /// </summary>
        protected abstract string ValueMSSQL();
        protected abstract string ValueSQLite();
        protected abstract string ValueMSACCESS();
        protected abstract string ValuePostgreSQL();

        /// <summary>
        /// A dialect value outside the four handled cases throws. Adding a dialect therefore needs
        /// a case here, in CreateComparisonClause and in both dispatchers of BaseExpression.
        /// </summary>
        public string Value()
        {
            switch (Settings.Provider.Dialect())
            {
                case DatabaseDialect.MSSQL:
                    return ValueMSSQL();

                case DatabaseDialect.SQLite:
                    return ValueSQLite();

                case DatabaseDialect.MSACCESS:
                    return ValueMSACCESS();

                case DatabaseDialect.PostgreSQL:
                    return ValuePostgreSQL();

                default:
                    throw new Exception("Dialekt nicht implementiert!");
            }
        }
        #endregion

        #region Create Comparison
        /// <summary>
        /// Dispatches like Value(). expr1 must be non-null, while expr2 may be a null reference to
        /// mean a comparison with NULL.
        /// </summary>
        protected string CreateComparisonClause(BaseExpression expr1, ComparisonOperator comparisonOperator, BaseExpression expr2)
        {
            switch (Settings.Provider.Dialect())
            {
                case DatabaseDialect.MSSQL:
                    return CreateComparisonClauseMSSQL(expr1, comparisonOperator, expr2);

                case DatabaseDialect.SQLite:
                    return CreateComparisonClauseSQLite(expr1, comparisonOperator, expr2);

                case DatabaseDialect.MSACCESS:
                    return CreateComparisonClauseMSACCESS(expr1, comparisonOperator, expr2);

                case DatabaseDialect.PostgreSQL:
                    return CreateComparisonClausePostgreSQL(expr1, comparisonOperator, expr2);

                default:
                    throw new System.Exception("Dialekt nicht implementiert!");
            }
        }

        private string CreateComparisonClausePostgreSQL(TelreVio.Expressions.BaseExpression expr1, TelreVio.Enums.ComparisonOperator comparisonOperator, TelreVio.Expressions.BaseExpression expr2)
        {
            return CreateComparisonClauseMSSQL(expr1, comparisonOperator, expr2);
        }

        private string CreateComparisonClauseSQLite(TelreVio.Expressions.BaseExpression expr1, TelreVio.Enums.ComparisonOperator comparisonOperator, TelreVio.Expressions.BaseExpression expr2)
        {
            return CreateComparisonClauseMSSQL(expr1, comparisonOperator, expr2);
        }

        private string CreateComparisonClauseMSACCESS(BaseExpression expr1, ComparisonOperator comparisonOperator, BaseExpression expr2)
        {
            return CreateComparisonClauseMSSQL(expr1, comparisonOperator, expr2);
        }

        /// <summary>
        /// Builds the text by concatenating each side's ExpressionValue() around the operator. No
        /// parentheses are added around either side, so callers such as Comparison bracket
        /// sub-clauses themselves.
        /// </summary>
        private string CreateComparisonClauseMSSQL(BaseExpression expr1, ComparisonOperator comparisonOperator, BaseExpression expr2)
        {
            string clause = "";

            // The right side counts as NULL when it is a null reference, a Null value, or a
            // Generic whose IsNull() is true.
            bool handledNullComparison = false;
            if (expr2 == null)
            {
                handledNullComparison = true;
            }

            if (expr2 is Null)
            {
                handledNullComparison = true;
            }

            // This check runs last, so for a Generic its IsNull() result alone decides the flag.
            if (expr2 is Generic)
            {
                handledNullComparison = ((Generic)expr2).IsNull();
            }

            // NULL is tested with IS NULL rather than = or <>, so equality becomes IS NULL and any
            // other operator throws. Example: expr1 rendering a, NotEquals and a null expr2 give
            // "NOT a IS NULL", where NOT negates the whole test.
            if (handledNullComparison)
            {
                if (comparisonOperator != ComparisonOperator.EqualsTo && comparisonOperator != ComparisonOperator.NotEquals)
                {
                    throw new Exception("Cannot use comparison operator " + comparisonOperator.ToString() + " for NULL values.");
                }

                switch (comparisonOperator)
                {
                    case ComparisonOperator.EqualsTo:
                        clause = expr1.ExpressionValue() + " IS NULL";
                        break;

                    case ComparisonOperator.NotEquals:
                        clause = "NOT " + expr1.ExpressionValue() + " IS NULL";
                        break;
                }
            }
            else
            {
                // Example: expr1 rendering a, expr2 rendering 5 and GreaterOrEquals give "a >= 5".
                // For In, expr2 goes inside the parentheses exactly as rendered, so a list
                // rendering "1, 2" gives "a IN (1, 2)". An operator not listed leaves the clause
                // empty.
                switch (comparisonOperator)
                {
                    case ComparisonOperator.EqualsTo:
                        clause = expr1.ExpressionValue() + " = " + expr2.ExpressionValue();
                        break;
                    case ComparisonOperator.NotEquals:
                        clause = expr1.ExpressionValue() + " <> " + expr2.ExpressionValue();
                        break;
                    case ComparisonOperator.GreaterThan:
                        clause = expr1.ExpressionValue() + " > " + expr2.ExpressionValue();
                        break;
                    case ComparisonOperator.GreaterOrEquals:
                        clause = expr1.ExpressionValue() + " >= " + expr2.ExpressionValue();
                        break;
                    case ComparisonOperator.LessThan:
                        clause = expr1.ExpressionValue() + " < " + expr2.ExpressionValue();
                        break;
                    case ComparisonOperator.LessOrEquals:
                        clause = expr1.ExpressionValue() + " <= " + expr2.ExpressionValue();
                        break;
                    case ComparisonOperator.Like:
                        clause = expr1.ExpressionValue() + " LIKE " + expr2.ExpressionValue();
                        break;
                    case ComparisonOperator.NotLike:
                        // The NOT prefix comes before the left side, e.g. "NOT a LIKE b", and
                        // negates the whole LIKE test.
                        clause = "NOT " + expr1.ExpressionValue() + " LIKE " + expr2.ExpressionValue();
                        break;
                    case ComparisonOperator.In:
                        clause = expr1.ExpressionValue() + " IN (" + expr2.ExpressionValue() + ")";
                        break;
                    case ComparisonOperator.NotIn:
                        clause = "NOT " + expr1.ExpressionValue() + " IN (" + expr2.ExpressionValue() + ")";
                        break;
                }
            }

            return clause;
        }
        #endregion
    }
}
