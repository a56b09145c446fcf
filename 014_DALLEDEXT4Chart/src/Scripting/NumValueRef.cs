/*
 * The base for numeric script values: it reports Double as its type and sends the untyped GetValue
 * through GetNumValue.
 */
using System;

namespace DALLEDEX.T4Chart.Scripting
{
    internal abstract class NumValueRef : ValueRef
    {
        public abstract double? GetNumValue(int index);
        public abstract int GetAggregation();

        #region ValueRef
        public override Type Type { get { return typeof(Double); } }
        public override Object GetValue(int index) { return GetNumValue(index); }
        #endregion
    }
}
