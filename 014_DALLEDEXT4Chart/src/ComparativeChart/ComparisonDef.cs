/*
 * Wraps a ComparisonAttribute with a class name and an assembly string, exposing the attribute's
 * fields as read-only properties. Identity rests only on ComparisonID: Equals, GetHashCode and the
 * == operator all compare that value. Display and description text come from the attribute.
 */
using System;

using DALLEDEX.T4Chart.ComparativeChart.Chart;
using DALLEDEX.T4Chart.ChartData;

namespace DALLEDEX.T4Chart.ComparativeChart
{
    public class ComparisonDef
    {
        ComparisonAttribute mAttr;
        string mClass;
        string mAssembly;
        internal ComparisonDef(ComparisonAttribute attr, string defclass, string assembly)
        {
            mAttr = attr;
            mClass = defclass;
            mAssembly = assembly;
        }
        public string Name { get { return mAttr.Name; } }
        public string Description { get { return mAttr.Description; } }
        internal string ID { get { return mAttr.ComparisonID; } }
        internal int SortIndex { get { return mAttr.SortIndex; } }
        internal string Class { get { return mClass; } }
        internal string Assembly { get { return mAssembly; } }
        /// <summary>
        /// Only the ComparisonID is compared, so two definitions with different names or classes
        /// but the same ID are equal; this matches GetHashCode, so instances behave consistently as
        /// dictionary or set keys.
        /// </summary>
        public override bool Equals(object obj)
        {
            ComparisonDef def = obj as ComparisonDef;
            if (def != null)
                return mAttr.ComparisonID.Equals(def.mAttr.ComparisonID);
            else
                return false;
        }
        public override int GetHashCode()
        {
            return mAttr.ComparisonID.GetHashCode();
        }
        public override string ToString()
        {
            return Name;
        }
        public static bool operator ==(ComparisonDef x, ComparisonDef y)
        {
            // Casting to object compares references and keeps this operator from calling itself;
            // two nulls or the same instance count as equal.
            if ((object)x == (object)y) return true;
            // Exactly one null operand gives false.
            if ((object)x == null || (object)y == null) return false;
            return x.ID == y.ID;
        }
        public static bool operator !=(ComparisonDef x, ComparisonDef y)
        {
            return !(x == y);
        }
    }
}
