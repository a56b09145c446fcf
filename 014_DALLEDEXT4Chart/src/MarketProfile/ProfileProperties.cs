/*
 * Holds the profile-building settings behind IConfigurable and signals changes through three
 * events: SessionsChanged, TPOIntervalChanged or ComputationPropertyChanged. Setters clean their
 * input before storing it, so readers never see a null session list, an empty letter sequence, a
 * null start letter or a minute or tick count below 1. The letter and display settings
 * (SplitLetters, SymbolStyle, StartLetter, the custom sequence and the brackets) are stored
 * without raising any event.
 */
using System;
using System.ComponentModel;

using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart.MarketProfile
{
    /// <summary>
    /// How the market profile is built: the sessions and minutes per TPO letter, the price range
    /// of one TPO row, the letters, and the initial-balance and opening-range lengths. Changing
    /// the sessions, the letter interval, or a setting the computation reads raises the matching
    /// event so the chart rebuilds its profiles.
    /// </summary>
    [Configurable("Market Profile", "How the market profile is built.")]
    internal class ProfileProperties : IConfigurable
    {
        /// <summary>
        /// 52 letters, upper case then lower case; this is also the default and the fallback for
        /// the custom sequence.
        /// </summary>
        public const string StandardLetters = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz";

        private MultiSession mSessions = MultiSession.Empty;
        private int mMinutesPerSymbol = 30;
        private int mSymbolPriceRange = 1;
        private bool mSplitLetters;
        private TPOSymbolStyle mSymbolStyle = TPOSymbolStyle.Letters;
        private string mStartLetter = "A";
        private bool mUseCustomLetterSequence;
        private string mCustomLetterSequence = StandardLetters;
        private bool mShowLetterOpenCloseBrackets;
        private int mIBMinutes = 60;
        private int mORMinutes = 5;
        private double mIBx1Percent = 150;
        private double mIBx2Percent = 200;

        public event EventHandler SessionsChanged;
        public event EventHandler TPOIntervalChanged;
        public event EventHandler ComputationPropertyChanged;

        private void Raise(EventHandler handler)
        {
            // The ?. operator lets setters run when no handler is subscribed.
            handler?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// The sessions of a trade date shown as profiles (an empty range: the whole trade date).
        /// </summary>
        [PropertyConfig("Sessions", "The sessions of a trade date, each shown as a profile.", 12, CustomEditor = "MultiSessionEditor")]
        public MultiSession Sessions
        {
            get { return mSessions; }
            set
            {
                // Null is stored as MultiSession.Empty. The event is raised on every set,
                // including when the same value is set again.
                mSessions = value ?? MultiSession.Empty;
                Raise(SessionsChanged);
            }
        }

        [PropertyConfig("Minutes per Letter", "The minutes of one TPO letter.", 0, MinValue = 1, MaxValue = 240)]
        [DefaultValue(30)]
        public int MinutesPerSymbol
        {
            get { return mMinutesPerSymbol; }
            set
            {
                // Values below 1 and the current value are ignored without raising an event. The
                // attribute's MaxValue of 240 is not checked here, so a value of 500 is stored.
                if (value < 1 || value == mMinutesPerSymbol) return;
                mMinutesPerSymbol = value;
                Raise(TPOIntervalChanged);
            }
        }

        [PropertyConfig("Ticks per Row", "The price ticks of one TPO row.", 1, MinValue = 1, MaxValue = 1000)]
        [DefaultValue(1)]
        public int SymbolPriceRange
        {
            get { return mSymbolPriceRange; }
            set
            {
                // Same guard as MinutesPerSymbol, but a change raises ComputationPropertyChanged
                // rather than TPOIntervalChanged.
                if (value < 1 || value == mSymbolPriceRange) return;
                mSymbolPriceRange = value;
                Raise(ComputationPropertyChanged);
            }
        }

        [PropertyConfig("Split Letters", "Shows each letter period in a column of its own.", 2)]
        [DefaultValue(false)]
        public bool SplitLetters
        {
            get { return mSplitLetters; }
            set { mSplitLetters = value; }
        }

        [PropertyConfig("Symbol Style", "Letters, or blocks instead of letters.", 3)]
        [DefaultValue(TPOSymbolStyle.Letters)]
        public TPOSymbolStyle SymbolStyle
        {
            get { return mSymbolStyle; }
            set { mSymbolStyle = value; }
        }

        [PropertyConfig("Start Letter", "The letter of the first period.", 4)]
        [DefaultValue("A")]
        public string StartLetter
        {
            get { return mStartLetter; }
            // Only the first character is kept, so "XYZ" becomes "X"; null or "" becomes "A".
            set { mStartLetter = string.IsNullOrEmpty(value) ? "A" : value.Substring(0, 1); }
        }

        [PropertyConfig("Custom Letters", "Uses the custom letter sequence.", 5)]
        [DefaultValue(false)]
        public bool UseCustomLetterSequence
        {
            get { return mUseCustomLetterSequence; }
            set { mUseCustomLetterSequence = value; }
        }

        [PropertyConfig("Letter Sequence", "The letters of the periods, in order.", 6)]
        [DefaultValue(StandardLetters)]
        public string CustomLetterSequence
        {
            get { return mCustomLetterSequence; }
            // A null or empty sequence falls back to StandardLetters, so the stored sequence
            // always has at least one letter.
            set { mCustomLetterSequence = string.IsNullOrEmpty(value) ? StandardLetters : value; }
        }

        [PropertyConfig("Open/Close Brackets", "Marks the opening and closing letters.", 7)]
        [DefaultValue(false)]
        public bool ShowLetterOpenCloseBrackets
        {
            get { return mShowLetterOpenCloseBrackets; }
            set { mShowLetterOpenCloseBrackets = value; }
        }

        [PropertyConfig("Initial Balance Minutes", "The minutes of the initial balance.", 8, MinValue = 1, MaxValue = 600)]
        [DefaultValue(60)]
        public int IBMinutes
        {
            get { return mIBMinutes; }
            set
            {
                // Ignores values below 1 and repeated values, like the opening-range minutes
                // below.
                if (value < 1 || value == mIBMinutes) return;
                mIBMinutes = value;
                Raise(ComputationPropertyChanged);
            }
        }

        [PropertyConfig("Opening Range Minutes", "The minutes of the opening range.", 9, MinValue = 1, MaxValue = 600)]
        [DefaultValue(5)]
        public int ORMinutes
        {
            get { return mORMinutes; }
            set
            {
                if (value < 1 || value == mORMinutes) return;
                mORMinutes = value;
                Raise(ComputationPropertyChanged);
            }
        }

        [PropertyConfig("IB Extension 1 (%)", "The first initial-balance extension, in percent of the balance.", 10, MinValue = 100, MaxValue = 1000)]
        [DefaultValue(150.0)]
        public double IBx1Percent
        {
            get { return mIBx1Percent; }
            // Has no range or equality check: every set, whether 50 or an unchanged value, is
            // stored and raises ComputationPropertyChanged.
            set { mIBx1Percent = value; Raise(ComputationPropertyChanged); }
        }

        [PropertyConfig("IB Extension 2 (%)", "The second initial-balance extension, in percent of the balance.", 11, MinValue = 100, MaxValue = 1000)]
        [DefaultValue(200.0)]
        public double IBx2Percent
        {
            get { return mIBx2Percent; }
            set { mIBx2Percent = value; Raise(ComputationPropertyChanged); }
        }

        public string ObjectName { get { return "Market Profile"; } }

        public string ObjectId { get { return "ProfileProperties"; } }

        public string Category { get { return "Profile"; } }

        public bool FilterProperty(string propertyname) { return false; }

        public bool IsEnabled(string propertyname)
        {
            // Only CustomLetterSequence can be disabled, and only while UseCustomLetterSequence is
            // false; every other name is always enabled.
            return propertyname != "CustomLetterSequence" || mUseCustomLetterSequence;
        }
    }
}
