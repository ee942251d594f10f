/*
 * Renders a row limit. MSSQL and MS Access write "TOP n" with an optional PERCENT, while SQLite
 * and PostgreSQL write "LIMIT n".
 */
using TelreVio.Enums;

namespace TelreVio.Clauses
{
    public class Top : BaseClause
    {
        #region Props
        private int Quantity;
        private TopUnitType Unit;
        #endregion

        #region Create
        public Top(int nr)
        {
            this.Quantity = nr;
            this.Unit = TopUnitType.Records;
        }

        public Top(int nr, TopUnitType aUnit)
        {
            this.Quantity = nr;
            this.Unit = aUnit;
        }
        #endregion

        #region value
        /// <summary>
        /// Example: Top(10, Percent) gives "TOP 10 PERCENT" and Top(10) gives "TOP 10".
        /// </summary>
        protected override string ValueMSSQL()
        {
            string result = "TOP " + this.Quantity;

            if (this.Unit == TopUnitType.Percent)
            {
                result += " PERCENT";
            }

            return result;
        }

        protected override string ValueMSACCESS()
        {
            return this.ValueMSSQL();
        }

        /// <summary>
        /// Only the quantity is used here; the unit is not read, so Top(10) gives "LIMIT 10".
        /// </summary>
        protected override string ValueSQLite()
        {
            return "LIMIT " + this.Quantity;
        }

        protected override string ValuePostgreSQL()
        {
            return "LIMIT " + this.Quantity;
        }
        #endregion
    }
}
