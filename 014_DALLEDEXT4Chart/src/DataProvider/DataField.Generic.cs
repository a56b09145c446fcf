/*
 * Defines a DataField that reads its value from a data point through a delegate rather than
 * reflection. It folds several alias parameters into the base settings and returns numeric results
 * as double.
 */
using System;
using System.Globalization;

namespace DALLEDEX.T4Chart.DataProvider
{
    internal class DataField<T,V> : DataField where T:class
    {
        /// <summary>
        /// Receives the data point already cast to T.
        /// </summary>
        private Func<T,V> mFunc;

        /// <summary>
        /// The callers name the same settings in several ways: format, fieldFormat and
        /// tooltipformat are the format string, priceField is istickprice, isvisible is vis, and
        /// a field used as the data series (useasdataseries, isValueField) is a primary field.
        /// </summary>
        public DataField(string name, Func<T,V> f, bool isprimary = false, string formatstring = "", bool istickprice = false, bool vis = true,
                         bool useasdataseries = false, bool isValueField = false, bool isvisible = true, bool priceField = false,
                         string format = null, string fieldFormat = null, string tooltipformat = null, string description = null,
                         bool autoDetectRange = false)
            : base(name, typeof(V), isprimary || useasdataseries || isValueField,
                   !string.IsNullOrEmpty(formatstring) ? formatstring : (format ?? fieldFormat ?? tooltipformat ?? ""),
                   istickprice || priceField, vis && isvisible)
        {
            // Format precedence is a non-empty formatstring, else the first non-null of format,
            // fieldFormat and tooltipformat, else empty. The field is visible only when both vis
            // and isvisible are true.
            mFunc = f;
        }

        public override object GetFieldValue(object providervalue)
        {
            // A null point, a value that is not a T, or a missing delegate gives null.
            if (providervalue != null && providervalue is T && mFunc != null)
            {
                T myvalue = providervalue as T;
                V retval = mFunc(myvalue);
                // The result becomes a boxed double for Price, int, float, double and decimal; for
                // example, an int 5 returns 5.0. A V of any other type, such as string, gives
                // null. The cast through object is needed because a generic V cannot be converted
                // to these types directly.
                if (typeof(V) == typeof(Price))
                {
                    return ((Price)(object) retval).ToDouble();
                }
                else if (typeof(V) == typeof(int))
                {
                    int iret = (int) (object) retval;
                    return (double) iret;
                }
                else if (typeof(V) == typeof(float))
                {
                    float fret = (float) (object) retval;
                    return (double) fret;
                }
                else if (typeof(V) == typeof(double))
                {
                    double dret = (double) (object) retval;
                    return dret;
                }
                else if (typeof(V) == typeof(decimal))
                {
                    decimal dret = (decimal) (object) retval;
                    return (double) dret;
                }
            }
            return null;
        }
    }
}
