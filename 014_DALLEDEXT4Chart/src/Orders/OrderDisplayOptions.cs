/*
 * Holds the account-related chart display settings, exposed to the configuration framework as one
 * IConfigurable object in the Account category. Most setters compare the new value with the stored
 * one and, only on a real change, store it and raise PropertiesChanged. The two sub-chart switches
 * raise their own toggle events carrying the new state instead, and a few settings are stored
 * silently with no event. Every event is raised inside a try block, so a throwing handler is
 * traced and does not propagate into the setter's caller.
 */
using System;
using System.ComponentModel;

using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart.Orders
{
    [ConfigurableAttribute("Account", "Options that control account related features of the chart.")]
    internal class OrderDisplayOptions : IConfigurable
    {
        /// <summary>
        /// Chooses when order details are shown; each Description attribute carries a readable
        /// label for its choice.
        /// </summary>
        public enum OrderDetailDisplayType
        {
            [Description("Always Display")]
            Always,
            [Description("Display on Mouse Over")]
            OnMouseOver,
            [Description("Never Display")]
            Never
        }

        #region Public events

        public event EventHandler PropertiesChanged;
        public event EventHandler<ToggleEventArgs> ToggleNetPositionChart;
        public event EventHandler<ToggleEventArgs> ToggleNetPLChart;

        #endregion

        #region Private data

        /// <summary>
        /// Created once per instance, so ObjectId is unique to each options object and stays fixed
        /// for its lifetime.
        /// </summary>
        private Guid mId = Guid.NewGuid();
        /// <summary>
        /// Defaults: trading off; orders, fills, rolled fills, across-chart order prices, net,
        /// P&amp;L and depth on; both sub-charts, average fill price, unrealized and realized
        /// P&amp;L off.
        /// </summary>
        private bool mTradingEnabled = false;
        private bool mDisplayOrders = true;
        private OrderDetailDisplayType mOrderDetailDisplay = OrderDetailDisplayType.Always;
        private bool mDisplayFills = true;
        private bool mDisplayRolloverPositions = true;
        private bool mDisplayNetPositionChart = false;
        private bool mDisplayNetPLChart = false;
        private bool mDisplayOrdersAcrossChart = true;
        private bool mDisplayAverageFillPrice = false;

        private bool mDisplayNet = true;
        private bool mDisplayPL = true;
        private bool mDisplayUPL = false;
        private bool mDisplayRPL = false;

        private bool mDisplayDepth = true;

        #endregion

        public OrderDisplayOptions()
        {
        }

        void OnSettingsChanged()
        {
            // Skipping the call when no handler is attached avoids invoking a null delegate.
            if (PropertiesChanged != null)
            {
                // If one handler throws, handlers after it in the invocation list are not called
                // for this change; the exception is only traced.
                try
                {
                    PropertiesChanged(this, new EventArgs());
                }
                catch (Exception x)
                {
                    Tracing.ErrorTrace("OrderDisplayOptions.OnSettingsChanged(), Event handler raised an exception: {0}", x);
                }
            }
        }

        void OnToggleNetPositionChart()
        {
            if (ToggleNetPositionChart != null)
            {
                try
                {
                    // The field is assigned before this is called, so the event carries the new
                    // state, for example true right after DisplayNetPositionChart is switched on.
                    ToggleNetPositionChart(this, new ToggleEventArgs(mDisplayNetPositionChart));
                }
                catch (Exception x)
                {
                    Tracing.ErrorTrace("OrderDisplayOptions.OnToggleNetPositionChart(), Event raised an exception: {0}", x);
                }
            }
        }

        void OnToggleNetPLChart()
        {
            if (ToggleNetPLChart != null)
            {
                try
                {
                    ToggleNetPLChart(this, new ToggleEventArgs(mDisplayNetPLChart));
                }
                catch (Exception x)
                {
                    Tracing.ErrorTrace("OrderDisplayOptions.OnToggleNetPLChart(), Event raised an exception: {0}", x);
                }
            }
        }

        [PropertyConfig("Enable Trading", "Whether on-chart order submission is enabled or not.")]
        public bool TradingEnabled
        {
            get { return mTradingEnabled; }

            set
            {
                // Setting the current value again is a no-op, with no store and no
                // PropertiesChanged, which avoids redundant notifications.
                if (!mTradingEnabled.Equals(value))
                {
                    mTradingEnabled = value;
                    OnSettingsChanged();
                }
            }
        }

        [PropertyConfig("Display Orders", "Whether to display orders on the chart or not.")]
        public bool DisplayOrders
        {
            get { return mDisplayOrders; }

            set
            {
                if (!mDisplayOrders.Equals(value))
                {
                    mDisplayOrders = value;
                    OnSettingsChanged();
                }
            }
        }

        [PropertyConfig("Order Details", "When to display the order details.")]
        [DefaultValue(OrderDetailDisplayType.Always)]
        public OrderDetailDisplayType OrderDetailDisplay
        {
            get { return mOrderDetailDisplay; }

            set
            {
                // Unlike the other checked setters, a change here raises no event, so listeners
                // pick up the new value only when they read it.
                if (!mOrderDetailDisplay.Equals(value))
                {
                    mOrderDetailDisplay = value;
                }
            }
        }

        [PropertyConfig("Display Fills", "Whether to display account trades on the chart or not.")]
        [DefaultValue(true)]
        public bool DisplayFills
        {
            get { return mDisplayFills; }

            set
            {
                if (mDisplayFills != value)
                {
                    mDisplayFills = value;
                    OnSettingsChanged();
                }
            }
        }

        /// <summary>
        /// IsEnabled reports this setting as disabled while DisplayFills is false.
        /// </summary>
        [PropertyConfig("Display Rolled Fills", "Whether to display fills for rollover/imported positions.")]
        [DefaultValue(true)]
        public bool DisplayRolloverPositions
        {
            get { return mDisplayRolloverPositions; }

            set
            {
                if (mDisplayRolloverPositions != value)
                {
                    mDisplayRolloverPositions = value;
                    OnSettingsChanged();
                }
            }
        }

        /// <summary>
        /// Stored without a change check or event; consumers see the new value on their next read.
        /// </summary>
        [PropertyConfig("Display Orders Across Chart", "Whether or not to display the order price across the entire chart.")]
        [DefaultValue(true)]
        public bool DisplayOrderPriceAcrossChart
        {
            get { return mDisplayOrdersAcrossChart; }
            set { mDisplayOrdersAcrossChart = value; }
        }

        /// <summary>
        /// Like DisplayOrderPriceAcrossChart, this is set silently with no event.
        /// </summary>
        [PropertyConfig("Display Avg Fill Price", "Whether or not to display the average fill price for this market.")]
        public bool DisplayAverageFillPriceIndicator
        {
            get { return mDisplayAverageFillPrice; }
            set { mDisplayAverageFillPrice = value; }
        }

        /// <summary>
        /// Marked Restorable = false; a change raises ToggleNetPositionChart rather than
        /// PropertiesChanged.
        /// </summary>
        [PropertyConfig("Display Net Position Chart", "Whether to display a chart of net position over time for this account and market.", Restorable = false)]
        public bool DisplayNetPositionChart
        {
            get { return mDisplayNetPositionChart; }

            set
            {
                if (!mDisplayNetPositionChart.Equals(value))
                {
                    mDisplayNetPositionChart = value;
                    OnToggleNetPositionChart();
                }
            }
        }

        /// <summary>
        /// Mirrors DisplayNetPositionChart, raising ToggleNetPLChart with the new value on each
        /// change.
        /// </summary>
        [PropertyConfig("Display Net P&L Chart", "Whether to display a chart of net profit and loss over time for this account and market.", Restorable = false)]
        public bool DisplayNetPLChart
        {
            get { return mDisplayNetPLChart; }

            set
            {
                if (!mDisplayNetPLChart.Equals(value))
                {
                    mDisplayNetPLChart = value;
                    OnToggleNetPLChart();
                }
            }
        }

        /// <summary>
        /// The four Position Display settings share one CustomGroup, and each raises
        /// PropertiesChanged on change.
        /// </summary>
        [PropertyConfig("Net Position", "Whether to display net position or not.", CustomGroup = "Position Display")]
        [DefaultValue(true)]
        public bool DisplayNet
        {
            get { return mDisplayNet; }

            set
            {
                if (!mDisplayNet.Equals(value))
                {
                    mDisplayNet = value;
                    OnSettingsChanged();
                }
            }
        }

        [PropertyConfig("P&L", "Whether to display P&L or not.", CustomGroup = "Position Display")]
        [DefaultValue(true)]
        public bool DisplayPL
        {
            get { return mDisplayPL; }

            set
            {
                if (!mDisplayPL.Equals(value))
                {
                    mDisplayPL = value;
                    OnSettingsChanged();
                }
            }
        }

        [PropertyConfig("Unrealized P&L", "Whether to display unrealized P&L or not.", CustomGroup = "Position Display")]
        [DefaultValue(false)]
        public bool DisplayUPL
        {
            get { return mDisplayUPL; }

            set
            {
                if (!mDisplayUPL.Equals(value))
                {
                    mDisplayUPL = value;
                    OnSettingsChanged();
                }
            }
        }

        [PropertyConfig("Realized P&L", "Whether to display realized P&L or not.", CustomGroup = "Position Display")]
        [DefaultValue(false)]
        public bool DisplayRPL
        {
            get { return mDisplayRPL; }

            set
            {
                if (!mDisplayRPL.Equals(value))
                {
                    mDisplayRPL = value;
                    OnSettingsChanged();
                }
            }
        }

        /// <summary>
        /// Has no PropertyConfig attribute, unlike the other settings, though a change still raises
        /// PropertiesChanged.
        /// </summary>
        public bool DisplayDepth
        {
            get { return mDisplayDepth; }

            set
            {
                if (!mDisplayDepth.Equals(value))
                {
                    mDisplayDepth = value;
                    OnSettingsChanged();
                }
            }
        }

        #region IConfigurable Members

        public string ObjectName { get { return "General Settings"; } }
        /// <summary>
        /// Built from the per-instance Guid, so two options objects never share an id.
        /// </summary>
        public string ObjectId { get { return mId.ToString(); } }
        public string Category { get { return "Account"; } }

        /// <summary>
        /// Answers false for every property name.
        /// </summary>
        public bool FilterProperty(string propertyname)
        {
            return false;
        }

        /// <summary>
        /// Only DisplayRolloverPositions depends on another setting: it reports disabled while
        /// DisplayFills is false, and every other name, including unknown ones, is enabled.
        /// Example: with DisplayFills false, IsEnabled("DisplayRolloverPositions") is false and
        /// IsEnabled("DisplayNet") is true.
        /// </summary>
        public bool IsEnabled(string propertyname)
        {
            if (propertyname == "DisplayRolloverPositions" && !mDisplayFills)
            {
                return false;
            }
            return true;
        }

        #endregion
    }
}
