/*
 * Event data letting a handler replace the text shown for a group row. It carries the group's raw
 * value and default formatted string, plus group context from GroupRowEventArgsBase.
 * FormattedValue is writable. The five-argument constructor leaves IsPrinting false, and the
 * six-argument one sets it.
 */
using DALLEDEX.T4Grid.GridData;

namespace DALLEDEX.T4Grid
{
    public sealed class CustomFormatGroupRowTextEventArgs : GroupRowEventArgsBase
    {
        object mObjectValue;
        string mFormattedValue;
        bool mPrinting;

        internal CustomFormatGroupRowTextEventArgs(DataManager mgr, GridRow gridrow, int level, object objvalue, string formattedvalue) : base(mgr, gridrow, level) {
            mObjectValue = objvalue;
            mFormattedValue = formattedvalue;
        }
        internal CustomFormatGroupRowTextEventArgs(DataManager mgr, GridRow gridrow, int level, object objvalue, string formattedvalue, bool printing) : base(mgr, gridrow, level) {
            mObjectValue = objvalue;
            mFormattedValue = formattedvalue;
            mPrinting = printing;
        }

        public object Value
        {
            get
            {
                return mObjectValue;
            }
        }

        /// <summary>
        /// Set by a handler to replace the text, with no validation, so null or empty strings are
        /// accepted as given.
        /// </summary>
        public string FormattedValue
        {
            get
            {
                return mFormattedValue;
            }
            set
            {
                mFormattedValue = value;
            }
        }

        public bool IsPrinting {
            get {
                return mPrinting;
            }
        }
    }
}
