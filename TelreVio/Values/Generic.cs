/*
 * Wraps a CLR value of any supported type and renders it as a SQL literal. It does this by handing
 * the value to the matching typed value class (Null, Boolean, Date, DateAndTime, Time, Numeric,
 * Text or Guid) and returning that class's ExpressionValue. Every dialect override calls the same
 * GetValue, so any difference between dialects must come from those typed classes. For DateTime
 * values, the DateTimeType setting chooses between date, date-and-time and time. An unsupported
 * type is not rejected at construction and throws only when the value is rendered.
 */
using System;

using TelreVio.Enums;

namespace TelreVio.Values
{
    /// <summary>
    /// Generic Value für alle Datentypen ausser Blob (object, byte[])
    /// </summary>
    public class Generic : BaseValue
    {
        /// <summary>
        /// Raw value as passed in; null and DBNull.Value are allowed.
        /// </summary>
        private object _value = null;
        /// <summary>
        /// Defaults to UseDate, so a DateTime given to the one-argument constructor renders without
        /// its time of day.
        /// </summary>
        private GenericDateTimeType _DateTimeType = GenericDateTimeType.UseDate;

        /// <summary>
        /// Generic Value für alle Datentypen ausser Blob (object, byte[])
        /// </summary>
        /// <param name="value">Der Wert kann von jedem Typ sein ausser Blob (object, byte[])</param>
        public Generic(object value)
        {
            _value = value;
        }

        /// <summary>
        /// Generic Value für alle Datentypen ausser Blob (object, byte[])
        /// </summary>
        /// <param name="value">Der Wert kann von jedem Typ sein ausser Blob (object, byte[])</param>
        /// <param name="dateType">Überschreibt die Property 'DateTimeType' falls der Wert vom Typ DateTime sein sollte</param>
        public Generic(object value, GenericDateTimeType dateType)
        {
            _value = value;
            _DateTimeType = dateType;
        }


        /// <summary>
        /// Prüft, ob der Wert NULL ist
        /// </summary>
        /// <returns></returns>
        public bool IsNull()
        {
            // Three forms count as null: a C# null, DBNull.Value and an instance of Values.Null.
            if (_value == null)
            {
                return true;
            }


            if (_value == DBNull.Value)
            {
                return true;
            }

            if (_value is TelreVio.Values.Null)
            {
                return true;
            }

            return false;
        }


        private string GetValue()
        {
            string val = "";



            // Null is tested first so that the GetType calls below never run on a null reference.
            if (_value == null)
            {
                val = new TelreVio.Values.Null().ExpressionValue();
            }
            else if (_value.GetType() == typeof(bool))
            {
                // Types are matched by exact GetType equality, so a boxed byte or uint matches no
                // branch and reaches the exception.
                val = new TelreVio.Values.Boolean((bool)_value).ExpressionValue();
            }
            else if (_value.GetType() == typeof(DateTime))
            {
                // Any enum value other than the three handled cases leaves val as an empty string.
                switch (_DateTimeType)
                {
                    case GenericDateTimeType.UseDate:
                        val = new TelreVio.Values.Date((DateTime)_value).ExpressionValue();
                        break;
                    case GenericDateTimeType.UseDateAndTime:
                        val = new TelreVio.Values.DateAndTime((DateTime)_value).ExpressionValue();
                        break;
                    case GenericDateTimeType.UseTime:
                        val = new TelreVio.Values.Time((DateTime)_value).ExpressionValue();
                        break;
                    default:
                        break;
                }

            }
            else if (_value.GetType() == typeof(Int16))
            {
                // A boxed value must be unboxed to its exact type, which is why each numeric type
                // has its own branch and cast that reaches the matching Numeric constructor
                // overload.
                val = new TelreVio.Values.Numeric((Int16)_value).ExpressionValue();
            }
            else if (_value.GetType() == typeof(Int32))
            {
                val = new TelreVio.Values.Numeric((Int32)_value).ExpressionValue();
            }
            else if (_value.GetType() == typeof(Int64))
            {
                val = new TelreVio.Values.Numeric((Int64)_value).ExpressionValue();
            }
            else if (_value.GetType() == typeof(decimal))
            {
                val = new TelreVio.Values.Numeric((decimal)_value).ExpressionValue();
            }
            else if (_value.GetType() == typeof(double))
            {
                val = new TelreVio.Values.Numeric((double)_value).ExpressionValue();
            }
            else if (_value.GetType() == typeof(float))
            {
                val = new TelreVio.Values.Numeric((float)_value).ExpressionValue();
            }
            else if (_value.GetType() == typeof(string))
            {
                val = new TelreVio.Values.Text((string)_value).ExpressionValue();
            }
            else if (_value.GetType() == typeof(Guid))
            {
                val = new TelreVio.Values.Guid((Guid)_value).ExpressionValue();
            }
            else if (_value == DBNull.Value || _value == null)
            {
                // Only DBNull.Value can reach this point, because a null value was handled first;
                // it renders the same way as null.
                val = new Null().ExpressionValue();
            }
            else
            {
                // The message includes the full type name; it is thrown at render time, not at
                // construction.
                throw new Exception("Generischer Typ '" + _value.GetType().ToString() + "' ist unbekannt!");
            }



            return val;
        }



        /// <summary>
        /// The declare and expression forms are identical for every dialect.
        /// </summary>
        protected override string DeclareValueMSSQL()
        {
            return GetValue();
        }

        protected override string DeclareValueSQLite()
        {
            return GetValue();
        }

        protected override string DeclareValueMSACCESS()
        {
            return GetValue();
        }

        protected override string DeclareValuePostgreSQL()
        {
            return GetValue();
        }



        protected override string ExpressionValueMSSQL()
        {
            return GetValue();
        }

        protected override string ExpressionValueSQLite()
        {
            return GetValue();
        }

        protected override string ExpressionValueMSACCESS()
        {
            return GetValue();
        }

        protected override string ExpressionValuePostgreSQL()
        {
            return GetValue();
        }
    }
}
