/*
 * Holds the continuation-chart options for one market behind an IConfigurable surface. All option
 * properties read and write one shared ContinuationSettings instance, whose field initializers
 * match the DefaultValue attributes. Only replacing that instance through Continuation raises
 * ContinuationPropertiesChanged, and an equality check guards it; the individual property setters
 * change the instance silently. FilterProperty and IsEnabled answer per property name, using
 * Market and the current continuation type.
 */
using System;
using System.Text;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Configuration;

namespace DALLEDEX.T4Chart
{
	/// <summary>
	/// The continuation chart configurable settings.
	/// </summary>
	[Configurable("Continuation Settings", "Settings for how continuation (contract) charts are created.")]
	public class ContinuationChartProperties : IConfigurable
	{
		/// <summary>
		/// Generated per instance and returned as ObjectId, so each instance gets its own id.
		/// </summary>
		private Guid mId = Guid.NewGuid();
		private IMarket mMarket;
		private ContinuationSettings mSettings = new ContinuationSettings();
		
		/// <summary>
		/// Constructor
		/// </summary>
		public ContinuationChartProperties()
		{
		}

		/// <summary>
		/// Returns the string representation of the settings.
		/// </summary>
		/// <returns>A string containing the settings.</returns>
		public override string ToString()
		{
			// Builds a short label from a type part and then a month suffix. Example:
			// ExpirationBased with RolloverThreshold 5 and ForwardMonths 2 gives "Expiry -5d/+2m";
			// any other type leaves the type part empty.
			StringBuilder s = new StringBuilder();
			if (ContinuationType == ContinuationType.VolumeBased)
			{
				s.Append("Volume");
			}
			else if(ContinuationType == ContinuationType.ExpirationBased)
			{
				s.AppendFormat("Expiry -{0}d/+{1}m", RolloverThreshold, ForwardMonths);
			}

			// 0xFFF sets all twelve low bits and 0 sets none, and both skip the suffix. Otherwise
			// each set bit appends one letter in ascending bit order, so 0x005 on a volume-based
			// setting yields "Volume (JM)".
			if ((int)ContractMonths != 0xFFF && ContractMonths != 0)
			{
				s.Append(" (");
				if (((int)ContractMonths & 0x001) == 0x001) s.Append("J");
				if (((int)ContractMonths & 0x002) == 0x002) s.Append("F");
				if (((int)ContractMonths & 0x004) == 0x004) s.Append("M");
				if (((int)ContractMonths & 0x008) == 0x008) s.Append("A");
				if (((int)ContractMonths & 0x010) == 0x010) s.Append("M");
				if (((int)ContractMonths & 0x020) == 0x020) s.Append("J");
				if (((int)ContractMonths & 0x040) == 0x040) s.Append("J");
				if (((int)ContractMonths & 0x080) == 0x080) s.Append("A");
				if (((int)ContractMonths & 0x100) == 0x100) s.Append("S");
				if (((int)ContractMonths & 0x200) == 0x200) s.Append("O");
				if (((int)ContractMonths & 0x400) == 0x400) s.Append("N");
				if (((int)ContractMonths & 0x800) == 0x800) s.Append("D");
				s.Append(")");
			}

			return s.ToString();
		}

		/// <summary>
		/// The market being configured.
		/// </summary>
		public IMarket Market
		{
			get { return mMarket; }
			set { mMarket = value; }
		}

		/// <summary>
		/// The continuation chart settings have changed.
		/// </summary>
		public event EventHandler ContinuationPropertiesChanged;

		/// <summary>
		/// Notify others the continuation properties have changed.
		/// </summary>
		private void OnSettingsChanged()
		{
			// Handler exceptions are traced and swallowed, so the Continuation setter still
			// completes after storing the new value.
			if(ContinuationPropertiesChanged != null)
			{
				try
				{
					ContinuationPropertiesChanged(this, new System.EventArgs());
				}
				catch(Exception e)
				{
					Tracing.ErrorTrace("ContinuationProperties.OnPropertyChanged(), Event handler raised an exception: {0}", e);
				}
			}
		}

		/// <summary>
		/// The continuation chart settings.
		/// </summary>
		[PropertyConfig("Continuation Type", "The contract continuation settings.", Restorable=false, CustomEditor="ContinuationSettingsEditor")]
		public ContinuationSettings Continuation
		{
			get { return mSettings; }
			set
			{
				// Equals compares type, rollover, forward months and contract months only, so a
				// value that differs just in VolumeForwardMonths is not stored and raises no
				// event. The reference itself is kept, so later edits to the assigned object show
				// through here.
				if(!mSettings.Equals(value))
				{
					mSettings = value;
					OnSettingsChanged();
				}
			}		
		}//Continuation

		/// <summary>
		/// The type of continuation settings to apply.
		/// </summary>
		[PropertyConfig("Continuation Type", "How continuation charts are to be constructed.")]
		[UserLevel(ConfigUserLevel.NonUser)]
		[System.ComponentModel.DefaultValue(ContinuationType.VolumeBased)]
		public ContinuationType ContinuationType
		{
			get { return mSettings.ContinuationType;}
			// Writes straight into the shared settings object; unlike Continuation, this raises no
			// ContinuationPropertiesChanged.
			set { mSettings.ContinuationType = value; }
		}

		/// <summary>
		/// The expiration marker eveluation roll-over period.
		/// </summary>
		[PropertyConfig("Rollover Days", "# of days prior to expiration after which contract is rolled over to next market.",MinValue=0,MaxValue=90)]
		[System.ComponentModel.DefaultValue(0)]
		public int RolloverThreshold
		{
			get{return mSettings.RolloverThreshold;}
			set{mSettings.RolloverThreshold = value;}
		}

		/// <summary>
		/// The maximum number of months forward to roll periods.
		///		e.g.
		///     current contract = xxxH04, ForwardMonths = 2, thre next contract
		///     would be Dec04
		/// </summary>
		[PropertyConfig("Forward Months", "How many months forward to look for next contract.", MinValue=0,MaxValue=24)]
		[System.ComponentModel.DefaultValue(0)]
		public int ForwardMonths
		{
			get { return mSettings.ForwardMonths; }
			set { mSettings.ForwardMonths = value; }
		}

		/// <summary>
		/// Bound at developer user level, and read and written through the same shared settings
		/// object as the other fields.
		/// </summary>
		[PropertyConfig("Volume Forward Months", "How many months forward to look for market volume comparisons.", 
			MinValue=0, MaxValue=int.MaxValue)]
		[UserLevel(ConfigUserLevel.Developer)]
		[System.ComponentModel.DefaultValue(12)]
		public int VolumeForwardMonths
		{
			get {return mSettings.VolumeForwardMonths;}
			set {mSettings.VolumeForwardMonths = value;}
		}
	
		/// <summary>
		/// The contract months to use when performing op/oi judgements to
		/// decide the continuation.
		/// </summary>
		[PropertyConfig("Contract Months", "Which contract months to use in creating the continuation.")]
		[System.ComponentModel.DefaultValue((ContractMonths)0xFFF)]
		public ContractMonths ContractMonths
		{
			get { return mSettings.ContractMonths; }
			set { mSettings.ContractMonths = value; }
		}

		#region IConfigurable Members

		public string ObjectName
		{
			get{return "Continuation Settings";}
		}

		public string ObjectId
		{
			get{return mId.ToString();}
		}

		public string Category
		{
			get{return "General";}
		}

		public bool FilterProperty(string propertyname)
		{
			// With no market set, every property name returns true.
			if(Market == null) return true;

			// Under volume-based continuation, the rollover, forward-month and contract-month
			// properties return true; every other name falls through to false.
			if (mSettings.ContinuationType == ContinuationType.VolumeBased && (propertyname == "RolloverThreshold" || propertyname == "ForwardMonths" || propertyname == "ContractMonths"))
			{
				return true;
			}
			
			return false;
		}

		public bool IsEnabled(string propertyname)
		{
			// Only the Continuation property reports enabled; every other name, including the
			// individually bound fields, gets false.
			if(propertyname == "Continuation") 
			{
				return true;
			}
			
			return false;
		}
		#endregion
		
		public class ContinuationSettings : IEquatable<ContinuationSettings>
		{
			/// <summary>
			/// Initial values mirror the DefaultValue attributes on the outer properties.
			/// </summary>
			public ContinuationType ContinuationType = ContinuationType.VolumeBased;
			public int RolloverThreshold = 0;
			public int ForwardMonths = 0;
			public int VolumeForwardMonths = 12;
			public ContractMonths ContractMonths = (ContractMonths)0xFFF;

			#region IEquatable<ContinuationSettings> Members

			public bool Equals(ContinuationSettings other)
			{
				// A null argument is unequal; otherwise all four compared fields must match, and
				// VolumeForwardMonths is ignored.
				if(other == null) return false;

				if(ContinuationType == other.ContinuationType) 
				{
					if (RolloverThreshold == other.RolloverThreshold) 
					{
						if (ForwardMonths == other.ForwardMonths)
						{
							if (ContractMonths == other.ContractMonths)
							{
								return true;
							}
						}
					}
				}

				return false;
			}

			public override string ToString()
			{
				if(ContinuationType == ContinuationType.VolumeBased) 
				{
					return "Volume";
				}
				else if(ContinuationType == ContinuationType.ExpirationBased) 
				{
					return "Expiration";
				}

				// Any type other than the two named ones maps to an empty string.
				return "";
			}

			#endregion
		}
	}	
}
