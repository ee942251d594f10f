/*
 * Base for SQL functions: subclasses store their arguments in _parameters and format the rendered
 * arguments into their own function text.
 */
using TelreVio.Expressions;
using System.Collections.Generic;
using System.Linq;

namespace TelreVio.Functions
{
    public abstract class BaseFunction : BaseExpression
    {
        #region Parameters
        protected TelreVio.Expressions.BaseExpression[] _parameters = null;
        #endregion

        /// <summary>
        /// Renders each parameter with ExpressionValue() in order; a null _parameters yields an
        /// empty array.
        /// </summary>
        protected string[] ResolvedParams()
        {
            List<string> result = new List<string>();
            if (this._parameters != null)
            {
                foreach (BaseExpression expr in this._parameters)
                {
                    result.Add(expr.ExpressionValue());
                }
            }

            return result.ToArray();
        }
    }
}
