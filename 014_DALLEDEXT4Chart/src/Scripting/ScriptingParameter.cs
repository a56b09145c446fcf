/*
 * Exposes one named setting of a ConfigurationState as a parameter. It stores no value itself:
 * every call looks up the id in the state again, so it always sees the current value ref. When the
 * id is missing, reads return null and writes return false.
 */
using System;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart.Scripting
{
    internal sealed class ScriptingParameter : IParameter
    {
        private String mId;
        private ConfigurationState mConfigState;
        private System.Action mOnUpdated;
        public ScriptingParameter(String id, ConfigurationState state, System.Action onupdated)
        {
            mId = id;
            mConfigState = state;
            mOnUpdated = onupdated;
        }
        public String Id { get { return mId; } }
        /// <summary>
        /// The cast assumes that every IConfigValueRef in the state is also a ValueRef, as
        /// NumConfigValueRef is; any other implementation would throw InvalidCastException.
        /// </summary>
        public Type ParameterType { get { IConfigValueRef vref = mConfigState.GetConfigValue(mId); if (vref != null) { return ((ValueRef)vref).Type; } else { return null; } } }
        public Object GetValue()
        {
            IConfigValueRef vref = mConfigState.GetConfigValue(mId);
            if (vref != null) { return vref.GetValue(); } else { return null; }
        }
        public bool SetValue(object value)
        {
            IConfigValueRef vref = mConfigState.GetConfigValue(mId);
            if (vref != null)
            {
                bool va = vref.SetValue(value);
                // The callback runs only when the underlying value really changed, so setting an
                // equal value fires nothing.
                if (va == true && mOnUpdated != null) { mOnUpdated(); }
                return va;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Always returns null; the default lives in the value ref that the configuration state
        /// holds.
        /// </summary>
        public object GetDefaultValue()
        {
            return null;
        }
    }
}
