using System;

namespace DALLEDEX.Plugin.Chart.DataProvider
{
    /// <summary>
    /// Encapsulates a field name and function call to retrieve a property from an
    /// IDataPoint instance
    /// </summary>
    public class DataField<T, N> : DataField where T : IDataPoint
    {
        /// <summary>
        /// The delegate casts its argument to T, so passing an item of another type throws
        /// InvalidCastException. A null getter leaves the delegate unset.
        /// </summary>
        public DataField(string name, 
            Func<T, N> getFieldValue, 
            bool isPrimary = false,
            string format = "",
            bool isTickPrice = false, 
            bool isExportValue = false)
        {
            this.Name = name;
            this.IsPrimary = isPrimary;
            this.FormatString = format;
            this.IsTickPrice = isTickPrice;
            // TypeOf records N, the declared result type, not the runtime type of the value.
            this.TypeOf = typeof(N);
            this.IsExportValue = isExportValue;

            if (getFieldValue != null)
            {
                this.GetFieldValueDelegate = (p) =>
                    getFieldValue((T) p);
            }
        }
    }
}
