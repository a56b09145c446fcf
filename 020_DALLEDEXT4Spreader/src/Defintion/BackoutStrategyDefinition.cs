/*
 * Holds the six reverse-strategy switches of a spread. The configuration grid shows them through
 * their PropertyConfig attributes, and each is marked as an execution change. Copy, Equals and
 * GetHashCode all cover exactly these six flags and leave out the configuration id. A copy
 * therefore compares equal to its source while keeping an id of its own.
 */
using System;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Spreader.Defintion
{
    /// <summary>
    /// The reverse (backout) strategy of a spread: what is done with the filled legs when another
    /// leg is rejected, cancelled or busted. Saved as the BackOut element beside the Spread.
    /// </summary>
    [Configurable("Reverse Strategy")]
    public class BackoutStrategyDefinition : IConfigurable
    {
        /// <summary>
        /// Defaults: enabled, not limited to opening, no pulls, the filled price rather than the
        /// market or top-of-book price, and the dialog shown.
        /// </summary>
        private bool mEnabled = true;
        private bool mOnlyWhenOpening = false;
        private bool mEnabledPulls = false;
        private bool mAtMarketPrice = false;
        private bool mAtTOBPrice = false;
        private bool mDialogDisplay = true;
        /// <summary>
        /// A fresh id for each instance, copies included; ObjectId reports it.
        /// </summary>
        private string mConfigID = Guid.NewGuid().ToString();

        [PropertyConfig("Reverse Strategy Enable", "Determines whether a balancing Reverse Strategy is executed if a leg is rejected.")]
        [SpreadChange(SpreadChange.Execution)]
        public bool Enabled { get { return mEnabled; } set { mEnabled = value; } }

        [PropertyConfig("Reverse Only To Open", "Only execute the reverse strategy when opening a position (i.e. the strategy market is flat).")]
        [SpreadChange(SpreadChange.Execution)]
        public bool OnlyWhenOpening { get { return mOnlyWhenOpening; } set { mOnlyWhenOpening = value; } }

        [PropertyConfig("Pulls on Reverse", "Determines if pulls are allowed while a Reverse Strategy is executing per a previous leg rejection.")]
        [SpreadChange(SpreadChange.Execution)]
        public bool EnabledPulls { get { return mEnabledPulls; } set { mEnabledPulls = value; } }

        [PropertyConfig("Reverse Fills At Market", "Determines if the Reverse Strategy order is entered at market price instead of the filled price.")]
        [SpreadChange(SpreadChange.Execution)]
        public bool AtMarketPrice { get { return mAtMarketPrice; } set { mAtMarketPrice = value; } }

        [PropertyConfig("Reverse Fills At TOB", "Determines if the Reverse Strategy order is entered at the top of book price instead of the filled price.")]
        [SpreadChange(SpreadChange.Execution)]
        public bool AtTOBPrice { get { return mAtTOBPrice; } set { mAtTOBPrice = value; } }

        [PropertyConfig("Reverse Strategy Dialog", "Determines if a dialog is displayed when a Reverse Strategy is executed.")]
        [SpreadChange(SpreadChange.Execution)]
        public bool DialogDisplay { get { return mDialogDisplay; } set { mDialogDisplay = value; } }

        /// <summary>
        /// Name and category are fixed text; FilterProperty returns false and IsEnabled returns
        /// true for any name.
        /// </summary>
        public string ObjectName { get { return "Reverse Strategy"; } }
        public string ObjectId { get { return mConfigID; } }
        public string Category { get { return "Reverse Strategy"; } }
        public bool FilterProperty(string propertyname) { return false; }
        public bool IsEnabled(string propertyname) { return true; }

        /// <summary>
        /// The new instance gets its own id from the field initializer, so only the flags carry
        /// over.
        /// </summary>
        public BackoutStrategyDefinition Copy()
        {
            BackoutStrategyDefinition instance = new BackoutStrategyDefinition();
            instance.mEnabled = mEnabled;
            instance.mOnlyWhenOpening = mOnlyWhenOpening;
            instance.mEnabledPulls = mEnabledPulls;
            instance.mAtMarketPrice = mAtMarketPrice;
            instance.mAtTOBPrice = mAtTOBPrice;
            instance.mDialogDisplay = mDialogDisplay;
            return instance;
        }

        public override bool Equals(object obj)
        {
            BackoutStrategyDefinition eq = obj as BackoutStrategyDefinition;
            // Null or another type gives false; the config id is not compared.
            return eq != null && mEnabled == eq.mEnabled && mOnlyWhenOpening == eq.mOnlyWhenOpening && mEnabledPulls == eq.mEnabledPulls
                && mAtMarketPrice == eq.mAtMarketPrice && mAtTOBPrice == eq.mAtTOBPrice && mDialogDisplay == eq.mDialogDisplay;
        }

        public override int GetHashCode()
        {
            // Seeds 17, then sets h = h*23 + the flag's hash for each flag, in the same order
            // Equals uses. By the sixth step 17*23^6 passes int range and wraps, which C#'s
            // default unchecked arithmetic allows.
            int h = 17;
            h = h * 23 + mEnabled.GetHashCode();
            h = h * 23 + mOnlyWhenOpening.GetHashCode();
            h = h * 23 + mEnabledPulls.GetHashCode();
            h = h * 23 + mAtMarketPrice.GetHashCode();
            h = h * 23 + mAtTOBPrice.GetHashCode();
            h = h * 23 + mDialogDisplay.GetHashCode();
            return h;
        }

        public override string ToString()
        {
            // One line naming each flag with its value in parentheses, e.g. Enabled (True)
            // OnlyWhenOpening (False).
            return string.Format("Enabled ({0}) OnlyWhenOpening ({1}) EnabledPulls ({2}) AtMarketPrice ({3}) AtTOBPrice ({4}) DialogDisplay ({5})",
                mEnabled, mOnlyWhenOpening, mEnabledPulls, mAtMarketPrice, mAtTOBPrice, mDialogDisplay);
        }
    }
}
