/*
 * Describes one named value inside a data point and reads it out. Depending on the constructor,
 * the value comes from a reflected public field or property, or from an indirect field source
 * addressed by member name or index. It can also come from an indexable data point addressed the
 * same way, or from a subclass override. GetFieldValue unwraps plugin points, picks the first
 * available accessor, and turns int, float, decimal and Price results into double;
 * TryGetDoubleValue builds on it.
 */
using System;
using System.Reflection;
using System.Globalization;

using DALLEDEX.T4Chart.DataProvider.Specialized;
using DALLEDEX.T4Chart.Studies.Plugin;
namespace DALLEDEX.T4Chart.DataProvider
{
    /// <summary>
    /// A named data field present in the data source provided
    /// </summary>
    public class DataField
    {
        public readonly string Name;
        public readonly string MemberName;
        public readonly Type Type;
        public readonly bool IsPrimary;
        public readonly string FormatString;
        public readonly bool IsTickPrice;
        public readonly bool IsVisible;

        /// <summary>
        /// Stays -1 unless an index constructor sets it, and -1 means no positional access.
        /// </summary>
        public readonly int MemberIndex = -1;

        private readonly FieldInfo mFieldInfo = null;
        private readonly PropertyInfo mPropertyInfo = null;

        /// <summary>
        /// When set, values come from this source by member name or index, and the data point
        /// passed in is only checked for null.
        /// </summary>
        private readonly IIndirectFieldDataSource mIndirectFieldDataSource = null;

        /// <summary>
        /// Used by subclasses that override GetFieldValue; it sets no accessor, name or index.
        /// </summary>
        protected DataField(string name, Type type, bool isprimary, string formatstring, bool istickprice, bool vis)
        {
            Name = name;
            Type = type;
            IsPrimary = isprimary;
            FormatString = formatstring;
            IsTickPrice = istickprice;
            IsVisible = vis;
        }
        
        /// <summary>
        /// Reads by member name from the indirect source.
        /// </summary>
        internal DataField(string name, string membername, IIndirectFieldDataSource src, Type type, bool isprimary)
        {
            Name = name;
            MemberName = membername;
            Type = type;
            IsPrimary = isprimary;
            FormatString = string.Empty;
            IsTickPrice = false;
            mIndirectFieldDataSource = src;
            IsVisible = true;
        }

        /// <summary>
        /// Reads by position from an indexable data point. The name is left empty so that the index
        /// is used.
        /// </summary>
        internal DataField(string name, int memberindex, Type type, bool isprimary)
        {
            Name = name;
            MemberName = string.Empty;
            MemberIndex = memberindex;
            Type = type;
            IsPrimary = isprimary;
            FormatString = string.Empty;
            IsTickPrice = false;
            IsVisible = true;
        }

        /// <summary>
        /// Reads by position from the indirect source.
        /// </summary>
        internal DataField(string name, int memberindex, IIndirectFieldDataSource src, Type type, bool isprimary)
        {
            Name = name;
            MemberName = string.Empty;
            MemberIndex = memberindex;
            Type = type;
            IsPrimary = isprimary;
            FormatString = string.Empty;
            IsTickPrice = false;
            mIndirectFieldDataSource = src;
            IsVisible = true;
        }
        
        /// <summary>
        /// Reads a public field through reflection.
        /// </summary>
        internal DataField(FieldInfo fi, string name, string membername, Type type, bool isprimary, string formatstring, bool istickprice, bool vis)
        {
            mFieldInfo = fi;
            Name = name;
            MemberName = membername;
            Type = type;
            IsPrimary = isprimary;
            FormatString = formatstring;
            IsTickPrice = istickprice;
            IsVisible = vis;
        }

        /// <summary>
        /// Reads a public property through reflection.
        /// </summary>
        internal DataField(PropertyInfo pi, string name, string membername, Type type, bool isprimary, string formatstring, bool istickprice, bool vis)
        {
            mPropertyInfo = pi;
            Name = name;
            MemberName = membername;
            Type = type;
            IsPrimary = isprimary;
            FormatString = formatstring;
            IsTickPrice = istickprice;
            IsVisible = vis;
        }
        
        public virtual bool TryGetDoubleValue(object providervalue, out double val)
        {
            object value = GetFieldValue(providervalue);
            bool isset = false;
            val = 0;
            if (value != null && value is double)
            {
                val = (double)value;
                isset = true;
            }
            else if (value != null)
            {
                try
                {
                    val = Convert.ToDouble(value);
                    isset = true;
                }
                catch (Exception e)
                {
                    Tracing.WarnTrace("DataField.TryGetDoubleValue(), Error converting value to double: {0}", e);
                }
            }
            return isset;
        }

        public virtual object GetFieldValue(object providervalue)
        {
            if (providervalue == null)
                return null;
            
            // A plugin point is unwrapped to the point it carries, which is then read again.
            if (providervalue is PluginDataPoint)
                return GetFieldValue(((PluginDataPoint)providervalue).DataPoint);

            object returnvalue = null;
            // Accessors are tried in order: reflected field, reflected property, indirect source,
            // then an indexable point. For the last two, a member name wins over an index.
            if (mFieldInfo != null)
            {
                returnvalue = mFieldInfo.GetValue(providervalue);
            }
            else if (mPropertyInfo != null)
            {
                returnvalue = mPropertyInfo.GetValue(providervalue, null);
            }
            else if (mIndirectFieldDataSource != null)
            {
                if (!string.IsNullOrEmpty(MemberName))
                    returnvalue = mIndirectFieldDataSource.GetFieldValue(MemberName);
                else if (MemberIndex >= 0)
                    returnvalue = mIndirectFieldDataSource.GetFieldValue(MemberIndex);
                else
                    Tracing.ErrorTrace("DataField.GetFieldValue(), {0}: No valid index to access indexable value.", Name);
            }
            else if (providervalue is IIndexableDataSourceValue)
            {
                if (!string.IsNullOrEmpty(MemberName))
                    returnvalue = (providervalue as IIndexableDataSourceValue)[MemberName];
                else if (MemberIndex >= 0)
                    returnvalue = (providervalue as IIndexableDataSourceValue)[MemberIndex];
                else
                    Tracing.ErrorTrace("DataField.GetFieldValue(), {0}: No valid index to access indexable value.", Name);
            }
            else
            {
                // Reached only when the point offers no way to read this field.
                Tracing.ErrorTrace("DataField.GetFieldValue(), {0}: FieldInfo nor PropertyInfo members are available to resolve provider value", Name);
                return null;
            }
            // Numeric results are normalised: an int 3 becomes 3.0, and float, decimal and Price
            // also become double. A double, any other type, and a null from a failed lookup pass
            // through unchanged.
            if (returnvalue is int)
            {
                int iret = (int) returnvalue;
                return (double) iret;
            }
            else if (returnvalue is float)
            {
                float fret = (float) returnvalue;
                return (double) fret;
            }
            else if (returnvalue is decimal)
            {
                decimal dret = (decimal) returnvalue;
                return (double) dret;
            }
            else if (returnvalue is Price)
            {
                return ((Price)returnvalue).ToDouble();
            }
            else
                return returnvalue;
        }
    }
}
