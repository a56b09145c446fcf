using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Chart.Scripting
{
	/// <summary>
	/// Represents the internal state of Configuration
	/// </summary>
	class	ConfigurationState
	{
		#region Static and private stuff

		// Maps configuration IDs (left hand side of configuration expressions) with configuration items.
		private Dictionary<string, IConfigValueRef> mConfig = new Dictionary<string, IConfigValueRef>();

		#endregion

		#region Public interface

		public ConfigurationState ()
		{ }

		/// <summary>
		/// Gets the configuration value for the given ID.
		/// </summary>
		/// <param name="id">Identifier of the configuration item.</param>
		/// <returns>The configuration or null if the item cannot be found.</returns>
		public IConfigValueRef GetConfigValue (string id)
		{
			// Stays null when the ID has no entry, which is the not-found result.
			IConfigValueRef ret = null;

			// IDs are upper-cased on both save and lookup, so "Color" and "COLOR" reach the same
			// item; ToUpper uses the current culture, and a null ID throws.
			mConfig.TryGetValue (id.ToUpper (), out ret);

			return ret;
		}

		/// <summary>
		/// Saves the configuration value for the given ID.
		/// </summary>
		/// <param name="id">Identifies the configuration item.</param>
		/// <param name="valref">Represents the configuration value.</param>
		public void SaveConfigValue (string id, IConfigValueRef valref)
		{
			// Saving an existing ID, in any letter case, replaces the earlier item; a null ID
			// throws.
			mConfig[id.ToUpper ()] = valref;
		}

		#endregion
	}
}
