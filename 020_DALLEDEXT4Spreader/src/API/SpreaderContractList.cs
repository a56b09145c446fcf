using System;
using System.Collections.Generic;
using System.Xml;

using DALLEDEX;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Spreader.Defintion;

namespace DALLEDEX.T4Spreader.API
{
	/// <summary>
	/// Represents list of Custom Strategy contracts used by the Spreader extension.
	/// </summary>
	/// <example>
	/// <code>T4.APIPlus.ContractList</code>
	/// </example>
	/// <seealso cref="T4.APIPlus.ContractList">ContractList Class</seealso>
	public class SpreaderContractList : ContractList
	{
		private Dictionary<String, SpreaderContract> mContractsBySytheticDefintionID = new Dictionary<string, SpreaderContract>();

		internal SpreaderContractList(Host host, SpreaderExchange exchg, XmlNode sprdrdef)
			: base(host, exchg)
		{
		}

		internal SpreaderContractList(Host host, SpreaderExchange exchg)
			: base(host, exchg)
		{
		}

		public SpreaderContract GetSpreaderContract(SpreadDefinition def)
		{
			SpreaderContract contract;

			if (mContractsBySytheticDefintionID.TryGetValue(def.SyntheticID, out contract))
			{
				return contract;
			}

			return null;
		}

		/// <summary>
		/// Keyed by SyntheticID, which is also used as the contract ID. The first call creates the
		/// contract, adds it to the list and subscribes to its updates. Later calls reinitialize
		/// the same instance. The return value is the InitializeContract result.
		/// </summary>
		public Boolean AddUpdateSpreaderContract(SpreadDefinition spreaddef)
		{
			SpreaderContract contract = null;

			// Find existing contract
			if (!mContractsBySytheticDefintionID.TryGetValue(spreaddef.SyntheticID, out contract))
			{
				// Create new contract
				contract = new SpreaderContract(Host, Exchange, spreaddef.SyntheticID);
				Add(contract);
				// Add to our internal collection
				mContractsBySytheticDefintionID.Add(spreaddef.SyntheticID, contract);
				// Forward any updates of that contract to the listeners of this list
				contract.ContractUpdate += new Contract.ContractUpdateEventHandler(SpreaderContract_ContractUpdate);

				Tracing.InfoTrace("SpreaderContractList.AddUpdateSpreaderContract(), New spreader contract '{0}' added to the contract list.", contract.ContractID);				
			}
			else
			{
				Tracing.InfoTrace("SpreaderContractList.AddUpdateSpreaderContract(), Updating existing contract '{0}' with new spread definition.", contract.ContractID);

			}

			// Initialize contract with SpreadDefinition.
			return contract.InitializeContract(spreaddef);
		}

		/// <summary>
		/// The contract is unmapped, removed and disposed before the update is raised, so listeners
		/// receive a contract that has already been disposed. An unknown definition is only traced.
		/// </summary>
		public void RemoveSpreaderContract(SpreadDefinition spreaddef)
		{
			SpreaderContract contract = null;

			// Find existing contract
			if (mContractsBySytheticDefintionID.TryGetValue(spreaddef.SyntheticID, out contract))
			{
				// Remove contract
				mContractsBySytheticDefintionID.Remove(spreaddef.SyntheticID);
				if (Contains(contract.ContractID))
				{
					Remove(contract);
				}
				contract.Dispose();

				// Emit an update that this contract has been removed.
				base.RaiseUpdate(contract);

				Tracing.InfoTrace("SpreaderContractList.RemoveSpreaderContract(), Contract '{0}' removed from the contract list.", contract.ContractID);
			}
			else
			{
				Tracing.InfoTrace("SpreaderContractList.RemoveSpreaderContract(), Contract for strategy definition '{0}' not found in the contract list.", spreaddef.SyntheticID);
			}
		}

		/// <summary>
		/// Forwards the contract's own updates as list updates so that listeners on the list see
		/// them.
		/// </summary>
		private void SpreaderContract_ContractUpdate(Contract poContract)
		{
			// If something about this contract changes, we need to raise this event ourselves.
			base.RaiseUpdate(poContract);
		}
	}
}
