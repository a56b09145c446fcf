using System;
using DALLEDEX.T4Grid.UserEdit.Editors;
using DALLEDEX.T4Grid.UserEdit;

namespace DALLEDEX.T4Spreader.Configuration.Editors
{
    /// <summary>
    /// MarketPickerEditor class.
    /// </summary>
    public class MarketPickerEditor : PopupEditor, IGridEditor
    {
        /// <summary>
        /// Default constructor.
        /// </summary>
        public MarketPickerEditor()
        {
        }

        /// <summary>
        /// Called when [create popup form].
        /// </summary>
        protected override System.Windows.Forms.Form OnCreatePopupForm()
        {
            // A new pop-up form is returned on each call, so no selection state is kept between
            // openings here.
            return new MarketPickerEditorPopupForm();
        }

        /// <summary>
        /// MarketPickerValue class.
        /// </summary>
        public class MarketPickerValue
        {
            /// <summary>
            /// Empty.
            /// </summary>
            public static readonly MarketPickerValue Empty;

            /// <summary>
            /// Exchange ID.
            /// </summary>
            public readonly string ExchangeID;
            /// <summary>
            /// Contract ID.
            /// </summary>
            public readonly string ContractID;
            /// <summary>
            /// Market ID.
            /// </summary>
            public readonly string MarketID;

            /// <summary>
            /// Empty uses three empty strings, so MarketID is empty, Market is null, and ToString
            /// shows the No Market text.
            /// </summary>
            static MarketPickerValue()
            {
                MarketPickerValue.Empty = new MarketPickerValue(string.Empty, string.Empty, string.Empty);
            }

            /// <summary>
            /// Initializes a new instance of the <see cref="MarketPickerValue" /> class.
            /// </summary>
            /// <param name="exchangeid">The exchange id.</param>
            /// <param name="contractid">The contract id.</param>
            /// <param name="marketid">The market id.</param>
            public MarketPickerValue(string exchangeid, string contractid, string marketid)
            {
                // Arguments are stored as given; a null argument makes Equals and GetHashCode
                // throw when they call methods on that field.
                this.ExchangeID = exchangeid;
                this.ContractID = contractid;
                this.MarketID = marketid;
            }

            /// <summary>
            /// Gets the market identified by this value, or null if it cannot be found.
            /// </summary>
            public APIPlus.Market Market
            {
                get
                {
                    // An empty or null MarketID returns null without touching market data.
                    // Otherwise each lookup level is checked for null before descending, so an
                    // unknown exchange or contract also gives null.
                    if (!string.IsNullOrEmpty(this.MarketID))
                    {

                        APIPlus.Exchange exchange = Spreader.Host.MarketData.Exchanges[this.ExchangeID];
                        if (exchange != null)
                        {

                            APIPlus.Contract contract = exchange.Contracts[this.ContractID];
                            if (contract != null)
                            {
                                // May be null when the contract has no market with this ID.
                                return contract.Markets[this.MarketID];
                            }
                        }
                    }
                    return null;
                }
            }

            /// <summary>
            /// Returns a <see cref="System.String" /> that represents this instance.
            /// </summary>
            /// <returns>
            /// A <see cref="System.String" /> that represents this instance.
            /// </returns>
            public override string ToString()
            {
                // Falls back to the raw MarketID when the market cannot be resolved, so a value
                // saved for a market not currently loaded still shows something readable.
                if (!string.IsNullOrEmpty(this.MarketID))
                {
                    APIPlus.Market market = this.Market;
                    if (market != null)
                    {
                        return market.Display.ShortDescription(false);
                    }
                    else
                    {
                        return this.MarketID;
                    }
                }
                else
                {
                    // The text inside the angle brackets comes from the resource manager, keyed by
                    // this type, so its wording can differ by language.
                    return "<" + DALLEDEX.ResourceManager.GetResourceString(GetType(), "No Market") + ">";
                }
            }

            /// <summary>
            /// Determines whether the specified <see cref="System.Object" /> is equal to this instance.
            /// </summary>
            /// <param name="obj">The <see cref="System.Object" /> to compare with this instance.</param>
            /// <returns>
            ///   <c>true</c> if the specified <see cref="System.Object" /> is equal to this instance; otherwise, <c>false</c>.
            /// </returns>
            public override bool Equals(object obj)
            {
                MarketPickerValue instance = obj as MarketPickerValue;
                if (instance != null)
                {
                    // Ordinal, case-sensitive comparison of all three IDs; the resolved Market is
                    // not compared, so two values naming the same market by different-case IDs are
                    // unequal.
                    return (this.ExchangeID.Equals(instance.ExchangeID) && this.ContractID.Equals(instance.ContractID) && this.MarketID.Equals(instance.MarketID));
                }
                else
                {
                    return false;
                }
            }

            /// <summary>
            /// Gets the hash code.
            /// </summary>
            public override int GetHashCode()
            {
                // Hashes the same three fields Equals compares, keeping equal values in the same
                // hash bucket.
                int iHashCode = 17;
                iHashCode = iHashCode * 23 + this.ExchangeID.GetHashCode();
                iHashCode = iHashCode * 23 + this.ContractID.GetHashCode();
                iHashCode = iHashCode * 23 + this.MarketID.GetHashCode();
                return iHashCode;
            }
        }
    }
}
