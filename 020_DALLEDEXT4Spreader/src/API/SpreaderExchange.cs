/*
 * Exposes spread contracts as an exchange of the spreadsheet market type, keeping them in a
 * contract list built from the host, the exchange itself and, when given, an XML definition node.
 * Adding, updating, removing and looking up spread contracts are passed straight to that list, and
 * the base class sees the same list through Contracts. Disposing walks the list and disposes each
 * contract in turn.
 */
using System;
using System.Xml;

using DALLEDEX.T4Spreader.Defintion;
using DALLEDEX.APIPlus;

namespace DALLEDEX.T4Spreader.API
{
    public class SpreaderExchange : Exchange, IDisposable
    {
        private string mExchangeID;
        private string mDescription;

        SpreaderContractList mContracts;

        /// <summary>
        /// Builds the contract list from the given definition node; the other constructor starts
        /// the list without one.
        /// </summary>
        internal SpreaderExchange(Host host, string exchid, string descr, XmlNode sprdrdef)
            :base(host, MarketType.Spreadsheet)
        {
            mExchangeID = exchid;
            mDescription = descr;
            mContracts = new SpreaderContractList(host, this, sprdrdef);
        }

        internal SpreaderExchange(Host host, string exchid, string descr)
            : base(host, MarketType.Spreadsheet)
        {
            mExchangeID = exchid;
            mDescription = descr;
            mContracts = new SpreaderContractList(host, this);
        }

        public void Dispose()
        {
            // A failure disposing one contract is traced and the loop goes on, so the remaining
            // contracts are still disposed.
            foreach (SpreaderContract contract in mContracts) {
                try {
                    // mContracts are made with base contract type so dispose is not in the interface
                    ((Contract)contract).Dispose();
                } catch (Exception e) {
                    Tracing.ErrorTrace("SpreaderExchange.Dispose(), Error disposing contract {0}, {1}", contract, e);
                }
            }
        }

        /// <summary>
        /// Returns whatever the list reports for adding or updating this definition.
        /// </summary>
        public bool AddUpdateSpreadContract(SpreadDefinition def) {
            return mContracts.AddUpdateSpreaderContract(def);

        }

        public void RemoveSpreadContract(SpreadDefinition def) {
            mContracts.RemoveSpreaderContract(def);
        }

        public SpreaderContract GetSpreaderContract(SpreadDefinition def) {
            return mContracts.GetSpreaderContract(def);
        }

        public override ContractType ContractType { get { return ContractType.Spreader; } }

        public override ContractList Contracts { get { return mContracts; } }

        public override string Description { get { return mDescription; } }

        /// <summary>
        /// Always reports enabled, whatever the host state.
        /// </summary>
        public override bool Enabled { get { return true; } }

        public override string ExchangeID { get { return mExchangeID; } }

        /// <summary>
        /// Read from the user's role on each get, not stored, so a role change shows up at once.
        /// </summary>
        public override MarketDataType MarketDataType {
            get {
                if (Host.UserData.InRoleStrategyQuotes) {
                        return MarketDataType.Simulated; // marketdata comes from strategies 
                } else {
                    return MarketDataType.None; //spreaders not intended to show quotes..
                }
            }
        }

        public override bool UDS { get { return false; } }

        public override string ClearingExchange { get { return ""; } }

    }
}
