/*
 * Emits a caller-supplied SQL fragment verbatim, with no quoting or escaping, as both its declared
 * form and its reference form in every dialect.
 */
namespace TelreVio.Expressions
{
    public class Literal : BaseExpression
    {
        /// <summary>
        /// Holds the raw text. Nothing is cached, so a change through the setter shows up at the
        /// next rendering.
        /// </summary>
        string _value;
        public string Value
        {
            get { return _value; }
            set { _value = value; }
        }

        public Literal(string value)
        {
            _value = value;
        }

        protected override string DeclareValueMSSQL()
        {
            return _value;
        }
        protected override string DeclareValueSQLite()
        {
            return _value;
        }
        protected override string DeclareValueMSACCESS()
        {
            return _value;
        }
        protected override string DeclareValuePostgreSQL()
        {
            return _value;
        }



        /// <summary>
        /// All four reference forms go through DeclareValueMSSQL. Changing that one method changes
        /// every reference form but leaves the other dialects' declared forms as they are.
        /// </summary>
        protected override string ExpressionValueMSSQL()
        {
            return this.DeclareValueMSSQL();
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
            return this.ExpressionValueMSSQL();
        }

    }
}
