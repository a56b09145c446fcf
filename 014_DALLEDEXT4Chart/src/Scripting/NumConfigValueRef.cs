/*
 * Wraps one configurable setting as a numeric script value: it is built from its config attribute
 * and a default, and then holds whatever value is set later. Script code reads the value through
 * GetNumValue, which turns any stored type into a double where possible. Configuration code reads
 * and writes the raw object through GetValue and SetValue.
 */
using System;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart.Scripting
{
    internal sealed class NumConfigValueRef : NumValueRef, IConfigValueRef
    {
        private PropertyConfigAttribute mAttr;
        private Object mValue;

        public NumConfigValueRef(PropertyConfigAttribute pattr, Object defaultvalue)
        {
            mAttr = pattr;
            mValue = defaultvalue;
        }

        public override ValueRef[] Children { get { return new ValueRef[0]; } }
        /// <summary>
        /// Reports the runtime type of the stored object, such as Int32 for a boxed int, rather
        /// than the Double that the base class reports; null when no value is held.
        /// </summary>
        public override Type Type { get { return mValue != null ? mValue.GetType() : null; } }
        /// <summary>
        /// The index is ignored because the value is a single scalar. A non-double such as int 5
        /// becomes 5.0 through Convert.ChangeType. An inconvertible value such as "abc" throws
        /// inside the conversion, which is swallowed, so the method returns null.
        /// </summary>
        public override double? GetNumValue(int index)
        {
            if (mValue != null)
            {
                if (mValue is double)
                {
                    return (double)mValue;
                }
                else
                {
                    try
                    {
                        return (double)System.Convert.ChangeType(mValue, typeof(double));
                    }
                    catch
                    {
                    }
                }
            }
            return null;
        }
        public override int GetAggregation()
        {
            return 0;
        }

        #region IConfigValueRef Members
        public PropertyConfigAttribute Attr { get { return mAttr; } }
        public Object GetValue()
        {
            return mValue;
        }
        /// <summary>
        /// Returns true only when the value really changed, which lets callers fire update
        /// notifications only then. A null input or an equal value returns false and leaves the
        /// state as it is.
        /// </summary>
        public Boolean SetValue(Object value)
        {
            if (value == null)
            {
                return false;
            }
            else if (!object.Equals(mValue, value))
            {
                mValue = value;
                return true;
            }
            return false;
        }
        #endregion
    }
}
