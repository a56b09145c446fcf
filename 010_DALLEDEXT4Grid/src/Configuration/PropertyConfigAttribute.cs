using System;
using System.ComponentModel;

namespace DALLEDEX.T4Grid.Configuration
{
	/// <summary>
	/// Provides meta-data on a property to implement the configuration framework.
	/// </summary>
	[AttributeUsage( AttributeTargets.Property, Inherited = true, AllowMultiple = false )]
	public class PropertyConfigAttribute : Attribute
	{
		#region Member Fields
		/// <summary>
		/// String settings start empty rather than null, except the description, which both
		/// constructors set.
		/// </summary>
		private string mDisplayName = string.Empty;
		private string mDescription;
		private string mCustomEditor = string.Empty;
		private string mCustomGroup = string.Empty;
		private int mOrdinal;
		private string mExConfig = string.Empty;
		/// <summary>
		/// Each limit and display setting is paired with a Has flag because 0 is a valid limit. A
		/// flag turns true only when its setter runs, so the getter alone cannot tell an unset
		/// limit from a limit of 0.
		/// </summary>
		private double mMinValue;
		private double mMaxValue;
		/// <summary>
		/// The step reads 0.1 until set, even though HasValueIncrement stays false.
		/// </summary>
		private double mValueIncrement = 0.1;
		private int mDisplayDecimals;
		private bool mHasMin;
		private bool mHasMax;
		private bool mHasValueIncrement;
		private bool mHasDisplayDecimals;
		private string mHotKey = string.Empty;
		/// <summary>
		/// Settings are restorable unless turned off, and RestoreOnly is off unless turned on.
		/// </summary>
		private bool mRestorable = true;
    private bool mRestoreOnly;
		#endregion

    /// <summary>
    /// Initializes a new instance of the <see cref="PropertyConfigAttribute" /> class.
    /// </summary>
    /// <param name="name">The name.</param>
    /// <param name="description">The description.</param>
    /// <param name="order">The ordinal.</param>
    public PropertyConfigAttribute( string name, string description, int order )
		{
			mDisplayName = name;
			mDescription = description;
			mOrdinal = order;
		}

		/// <summary>
		/// For the named form: [PropertyConfig(ConfigName = ..., ConfigDescription = ...)].
		/// </summary>
		public PropertyConfigAttribute()
		{
		}

		/// <summary>
		/// Same as DisplayName.
		/// </summary>
		public string ConfigName
		{
			get { return mDisplayName; }
			set { mDisplayName = value; }
		}

		/// <summary>
		/// Same as Description.
		/// </summary>
		public string ConfigDescription
		{
			get { return mDescription; }
			set { mDescription = value; }
		}

		/// <summary>
		/// For the form with a name only; the description is empty.
		/// </summary>
		public PropertyConfigAttribute( string name ) : this( name, "" )
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="PropertyConfigAttribute"/> class.
		/// </summary>
		/// <param name="name">Name of the property whose configuration is described.</param>
		/// <param name="description">Description explaining what the property is.</param>
		public PropertyConfigAttribute( string name, string description )
		{
			mDisplayName = name;
			mDescription = description;
			// Ordinal is 0 when not given.
			mOrdinal = 0;
		}

		/// <summary>
		/// Gets or sets the hot key.
		/// </summary>
		/// <value>The hot key.</value>
		public string HotKey
		{
			get
			{
				return mHotKey;
			}
			set
			{
				mHotKey = value;
			}
		}

    /// <summary>
    /// Gets or sets a value indicating whether this <see cref="PropertyConfigAttribute"/> is restorable.
    /// </summary>
    /// <value><c>true</c> if restorable; otherwise, <c>false</c>.</value>
    public bool Restorable
		{
			get
			{
				return mRestorable;
			}
			set
			{
				mRestorable = value;
			}
		}

		/// <summary>
		/// Gets or sets the restore-only flag of this <see cref="PropertyConfigAttribute" />.
		/// </summary>
		/// <value><c>true</c> if restore only; otherwise, <c>false</c>.</value>
		public bool RestoreOnly
    {
      get
      {
        return mRestoreOnly;
      }
      set
      {
        mRestoreOnly = value;
      }
    }

    /// <summary>
    /// Gets the description.
    /// </summary>
    /// <value>The description.</value>
    public string Description
		{
			get
			{
				return mDescription;
			}
		}

		/// <summary>
		/// Gets or sets the display name.
		/// </summary>
		/// <value>The display name.</value>
		public string DisplayName
		{
			get
			{
				return mDisplayName;
			}
			set
			{
				mDisplayName = value;
			}
		}

    /// <summary>
    /// Gets or sets the ordinal.
    /// </summary>
    /// <value>The ordinal.</value>
    public int Ordinal
		{
			get
			{
				return mOrdinal;
			}
			set
			{
				mOrdinal = value;
			}
		}

		/// <summary>
		/// Gets or sets the custom editor. Custom editors can provide EX configuration by appending a semicolon then the ex config string to the value of this property.
		/// </summary>
		/// <value>The custom editor.</value>
		public string CustomEditor
		{
			get
			{
				return mCustomEditor;
			}
			set
			{
				// Text before the first ';' is the editor name, and the next piece replaces
				// ExConfig. For example, "Spin;0-100" gives editor "Spin" and ExConfig "0-100".
				// Pieces after a second ';' are dropped. Without a ';', ExConfig keeps its earlier
				// value.
				string[] args = value.Split( ';' );
				if ( args.Length > 0 )
				{
					mCustomEditor = args[0];
					if ( args.Length > 1 )
						mExConfig = args[1];
				}
			}
		}

		/// <summary>
		/// Gets or sets the custom group.
		/// </summary>
		/// <value>The custom group.</value>
		public string CustomGroup
		{
			get
			{
				return mCustomGroup;
			}
			set
			{
				mCustomGroup = value;
			}
		}

		/// <summary>
		/// Gets or sets the ex config setting when using a custom editor.
		/// </summary>
		/// <value>The ex config.</value>
		public string ExConfig
		{
			get
			{
				return mExConfig;
			}
			// When both CustomEditor (with a ';') and ExConfig are given, whichever is assigned
			// last wins.
			set
			{
				mExConfig = value;
			}
		}

		/// <summary>
		/// Gets or sets the min value.
		/// </summary>
		/// <value>The min value.</value>
		public double MinValue
		{
			get
			{
				return mMinValue;
			}
			set
			{
				// Any assignment, even 0, marks the minimum as present. MaxValue, ValueIncrement
				// and DisplayDecimals follow the same rule.
				mMinValue = value;
				mHasMin = true;
			}
		}

		/// <summary>
		/// Gets or sets the max value.
		/// </summary>
		/// <value>The max value.</value>
		public double MaxValue
		{
			get
			{
				return mMaxValue;
			}
			set
			{
				mMaxValue = value;
				mHasMax = true;
			}
		}

		/// <summary>
		/// Gets or sets the value increment.
		/// </summary>
		/// <value>The value increment.</value>
		public double ValueIncrement
		{
			get
			{
				return mValueIncrement;
			}
			set
			{
				mValueIncrement = value;
				mHasValueIncrement = true;
			}
		}

		/// <summary>
		/// Gets or sets the display decimals.
		/// </summary>
		/// <value>The display decimals.</value>
		public int DisplayDecimals
		{
			get
			{
				return mDisplayDecimals;
			}
			set
			{
				mDisplayDecimals = value;
				mHasDisplayDecimals = true;
			}
		}

		/// <summary>
		/// Gets a value indicating whether this PropertyConfigAttribute has min value.
		/// </summary>
		/// <value><c>true</c> if has min value; otherwise, <c>false</c>.</value>
		public bool HasMinValue
		{
			get
			{
				return mHasMin;
			}
		}

		/// <summary>
		/// Gets a value indicating whether this PropertyConfigAttribute has max value.
		/// </summary>
		/// <value><c>true</c> if has max value; otherwise, <c>false</c>.</value>
		public bool HasMaxValue
		{
			get
			{
				return mHasMax;
			}
		}

		/// <summary>
		/// Gets a value indicating whether this PropertyConfigAttribute has value increment.
		/// </summary>
		/// <value><c>true</c> if has value increment; otherwise, <c>false</c>.</value>
		public bool HasValueIncrement
		{
			get
			{
				return mHasValueIncrement;
			}
		}

		/// <summary>
		/// Gets a value indicating whether this PropertyConfigAttribute has display decimals.
		/// </summary>
		/// <value><c>true</c> if has display decimals; otherwise, <c>false</c>.</value>
		public bool HasDisplayDecimals
		{
			get
			{
				return mHasDisplayDecimals;
			}
		}

		/// <summary>
		/// For composite types, this specifies whether we should recurse into them.
		/// </summary>
		public class RecurseAttribute : Attribute
		{
			private readonly bool mRecurse;

			/// <summary>
			/// Initializes a new instance of the <see cref="RecurseAttribute"/> class.
			/// </summary>
			/// <param name="recurse">if set to <c>true</c> [recurse].</param>
			public RecurseAttribute( bool recurse )
			{
				mRecurse = recurse;
			}

			/// <summary>
			/// Gets a value indicating whether to recurse.
			/// </summary>
			/// <value><c>true</c> if recurse; otherwise, <c>false</c>.</value>
			public bool Recurse
			{
				get
				{
					return mRecurse;
				}
			}
		}
	}
}
