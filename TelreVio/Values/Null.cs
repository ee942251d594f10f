/*
 * Renders the SQL keyword NULL. It holds no state, and every dialect and both the declare and
 * expression forms end in DeclareValueMSSQL, so they all give the same text.
 */
namespace TelreVio.Values
{
    /// <summary>
    /// NULL Wert
    /// </summary>
    public class Null : BaseValue
    {
        /// <summary>
        /// NULL Wert
        /// </summary>
        public Null()
        {

        }



        protected override string DeclareValueMSSQL()
        {

            // Generic relies on this class when it renders null or DBNull values.
            return "NULL";

        }

        protected override string DeclareValueSQLite()
        {
            return DeclareValueMSSQL();
        }

        protected override string DeclareValueMSACCESS()
        {
            return DeclareValueMSSQL();
        }

        protected override string DeclareValuePostgreSQL()
        {
            return DeclareValueMSSQL();
        }




        protected override string ExpressionValueMSSQL()
        {
            return DeclareValueMSSQL();
        }

        protected override string ExpressionValueSQLite()
        {
            return DeclareValueSQLite();
        }

        protected override string ExpressionValueMSACCESS()
        {
            return DeclareValueMSACCESS();
        }

        protected override string ExpressionValuePostgreSQL()
        {
            return DeclareValuePostgreSQL();
        }
    }
}
