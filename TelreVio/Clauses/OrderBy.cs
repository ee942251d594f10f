/*
 * Renders one ORDER BY item: the field's expression form followed by ASC or DESC. MSSQL and SQLite
 * build the same text. MS Access forwards to the MSSQL form and PostgreSQL to the SQLite form.
 */
using TelreVio.Expressions;
using TelreVio.Enums;

namespace TelreVio.Clauses
{
    public class OrderBy : BaseClause
    {
        #region Props
        private Field Field;
        private SortingType SortOrder;
        #endregion

        #region Create
        /// <summary>
        /// Without an explicit order, the item sorts ascending.
        /// </summary>
        public OrderBy(Field field)
        {
            this.Field = field;
            this.SortOrder = SortingType.Ascending;
        }

        public OrderBy(Field field, SortingType order)
        {
            this.Field = field;
            this.SortOrder = order;
        }
        #endregion

        #region value
        protected override string ValueMSSQL()
        {
            string result = "";

            // Example: a field rendering a with Descending gives "a DESC". A SortingType not
            // listed yields an empty string.
            switch (SortOrder)
            {
                case SortingType.Ascending:
                    result = this.Field.ExpressionValue() + " ASC";
                    break;

                case SortingType.Descending:
                    result = this.Field.ExpressionValue() + " DESC";
                    break;
            }

            return result;
        }

        protected override string ValueSQLite()
        {
            string result = "";

            switch (SortOrder)
            {
                case SortingType.Ascending:
                    result = this.Field.ExpressionValue() + " ASC";
                    break;

                case SortingType.Descending:
                    result = this.Field.ExpressionValue() + " DESC";
                    break;
            }

            return result;
        }

        protected override string ValueMSACCESS()
        {
            return this.ValueMSSQL();
        }

        protected override string ValuePostgreSQL()
        {
            return this.ValueSQLite();
        }
        #endregion
    }
}
