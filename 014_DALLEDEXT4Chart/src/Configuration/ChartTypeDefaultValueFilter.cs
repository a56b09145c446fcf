/*
 * Supplies default values for configuration properties that depend on the active chart type. A
 * property can carry several ChartTypeDefaultValueAttribute entries, each pairing a ChartType with
 * a value. ChartTypeDefaultValueFilter returns the value whose chart type matches its own.
 * MultiDefaultValueFilter asks several filters in order and keeps the first non-null answer. A
 * null result means no filter had a default for that property.
 */
using System;
using System.Collections.Generic;
using System.Reflection;

using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart.Configuration
{
    /// <summary>
    /// Custom attribute to apply when shading based on chart type
    /// </summary>
    [AttributeUsage(AttributeTargets.Property, Inherited = true, AllowMultiple = true)]
    internal class ChartTypeDefaultValueAttribute : Attribute
    {
        /// <summary>
        /// Chart type this default belongs to; AllowMultiple lets one property carry one of these
        /// per chart type.
        /// </summary>
        readonly ChartType mChartType;
        readonly object mValue;

        public ChartTypeDefaultValueAttribute(ChartType charttype, object defaultvalue)
        {
            mChartType = charttype;
            mValue = defaultvalue;
        }

        public ChartType ChartType
        {
            get { return mChartType; }
        }

        public object DefaultValue
        {
            get { return mValue; }
        }
    }

    /// <summary>
    /// Returns the default value for a property based onthe custom attribute if pressent and chart type 
    /// </summary>
    internal class ChartTypeDefaultValueFilter : IDefaultValueFilter
    {
        private ChartType mChartType;
        public ChartTypeDefaultValueFilter(ChartType charttype)
        {
            mChartType = charttype;
        }
        public object GetDefaultValue(object configobject, PropertyInfo pi)
        {
            // Inherited attributes are included, so an overriding property still sees its base
            // defaults. The first attribute whose chart type matches wins, so if two name the same
            // chart type, the one reflection returns first is used.
            object[] attributes = pi.GetCustomAttributes(typeof(ChartTypeDefaultValueAttribute), true);
            for (int i = 0; i < attributes.Length; ++i)
            {
                ChartTypeDefaultValueAttribute att = attributes[i] as ChartTypeDefaultValueAttribute;
                if (mChartType == att.ChartType)
                {
                    return att.DefaultValue;
                }
            }
            // Fallback when no attribute matches: on Point and Figure or Renko charts, any
            // property of type MAPriceType defaults to Average even without an attribute.
            if ((mChartType == ChartType.PointAndFigure || mChartType == ChartType.Renko) &&
                pi.PropertyType == typeof(MAPriceType))
                return MAPriceType.Average;

            // otherwise return null
            return null;
        }
    }

    /// <summary>
    /// Chains a set of IDefaultValueFilter to return the first non-null value
    /// </summary>
    internal class MultiDefaultValueFilter : IDefaultValueFilter
    {
        List<IDefaultValueFilter> mFilters;

        public MultiDefaultValueFilter(params IDefaultValueFilter[] filters)
        {
            mFilters = new List<IDefaultValueFilter>(filters);
        }

        public object GetDefaultValue(object configobject, PropertyInfo pi)
        {
            // Filters are asked in constructor order. With (A, B), B is consulted only when A
            // returns null, and null comes back only when every filter returned null.
            foreach (IDefaultValueFilter filter in mFilters)
            {
                object o = filter.GetDefaultValue(configobject, pi);
                if (o != null)
                {
                    return o;
                }
            }
            return null;
        }
    }

}
