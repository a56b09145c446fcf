/*
 * Per-contract configuration object that exposes which calendar months the forward curve display
 * includes, through the settings framework's configurable interface. Each instance gets a fresh
 * random id, so ObjectId differs between instances even for the same contract. The contract name
 * passed to the constructor becomes the category.
 */
using System;
using System.ComponentModel;

using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Controls.ForwardCurves {
    [Configurable("General", "General properties for this forward curve window.", UserDefaults = false)]
    public class ForwardCurveContractSettings : IConfigurable {
        readonly string mContractName;
        readonly Guid mId = Guid.NewGuid();

        public ForwardCurveContractSettings(string contractName) {
            mContractName = contractName;
        }

        /// <summary>
        /// Each month is one bit, with January the lowest, so any subset of months combines with
        /// bitwise OR into a single value. All sets the low twelve bits (0xFFF).
        /// </summary>
        [Flags()]
        public enum CalendarMonths {
            January = 0x001,
            February = 0x002,
            March = 0x004,
            April = 0x008,
            May = 0x010,
            June = 0x020,
            July = 0x040,
            August = 0x080,
            September = 0x100,
            October = 0x200,
            November = 0x400,
            December = 0x800,
            [Description("")]
            All = January | February | March | April | May | June | July | August | September | October | November | December,
        }

        [PropertyConfig("Include Months", "Which months to include in the display.")]
        [DefaultValue(CalendarMonths.All)]
        public CalendarMonths Months { get; set; } = CalendarMonths.All;

        public string ObjectName {
            get { return "Contract Settings"; }
        }

        public string ObjectId {
            get { return mId.ToString(); }
        }

        public string Category {
            get { return mContractName; }
        }

        /// <summary>
        /// No property is filtered out, and IsEnabled returns true for every name, so Months is
        /// always shown and editable.
        /// </summary>
        public bool FilterProperty(string propertyname) {
            return false;
        }
        public bool IsEnabled(string propertyname) {
            return true;
        }
    }
}
