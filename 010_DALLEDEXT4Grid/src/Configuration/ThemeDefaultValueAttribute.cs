using System;
using System.ComponentModel;

namespace DALLEDEX.T4Grid.Configuration
{
	/// <summary>
	/// Class ThemeDefaultValueAttribute.
	/// </summary>
	[AttributeUsage( AttributeTargets.All, Inherited = true, AllowMultiple = true )]
	public class ThemeDefaultValueAttribute : DefaultValueAttribute
	{
		/// <summary>
		/// Deriving from DefaultValueAttribute lets the base class store the value. AllowMultiple
		/// lets one property carry one entry per theme, matched exactly by
		/// DisplayThemeDefaultValueFilter.
		/// </summary>
		private string mTheme;

		/// <summary>
		/// Initializes a new instance of the <see cref="ThemeDefaultValueAttribute"/> class.
		/// </summary>
		/// <param name="theme">The theme.</param>
		/// <param name="value">if set to <c>true</c> [value].</param>
		public ThemeDefaultValueAttribute( string theme, bool value )
			: base( value )
		{
			// There is one overload per constant type an attribute argument can take. Each passes
			// the value straight to the matching base constructor.
			mTheme = theme;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="ThemeDefaultValueAttribute"/> class.
		/// </summary>
		/// <param name="theme">The theme.</param>
		/// <param name="value">The value.</param>
		public ThemeDefaultValueAttribute( string theme, byte value )
			: base( value )
		{
			mTheme = theme;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="ThemeDefaultValueAttribute"/> class.
		/// </summary>
		/// <param name="theme">The theme.</param>
		/// <param name="value">The value.</param>
		public ThemeDefaultValueAttribute( string theme, char value )
			: base( value )
		{
			mTheme = theme;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="ThemeDefaultValueAttribute"/> class.
		/// </summary>
		/// <param name="theme">The theme.</param>
		/// <param name="value">The value.</param>
		public ThemeDefaultValueAttribute( string theme, double value )
			: base( value )
		{
			mTheme = theme;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="ThemeDefaultValueAttribute"/> class.
		/// </summary>
		/// <param name="theme">The theme.</param>
		/// <param name="value">The value.</param>
		public ThemeDefaultValueAttribute( string theme, short value )
			: base( value )
		{
			mTheme = theme;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="ThemeDefaultValueAttribute"/> class.
		/// </summary>
		/// <param name="theme">The theme.</param>
		/// <param name="value">The value.</param>
		public ThemeDefaultValueAttribute( string theme, int value )
			: base( value )
		{
			mTheme = theme;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="ThemeDefaultValueAttribute"/> class.
		/// </summary>
		/// <param name="theme">The theme.</param>
		/// <param name="value">The value.</param>
		public ThemeDefaultValueAttribute( string theme, long value )
			: base( value )
		{
			mTheme = theme;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="ThemeDefaultValueAttribute"/> class.
		/// </summary>
		/// <param name="theme">The theme.</param>
		/// <param name="value">The value.</param>
		public ThemeDefaultValueAttribute( string theme, float value )
			: base( value )
		{
			mTheme = theme;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="ThemeDefaultValueAttribute"/> class.
		/// </summary>
		/// <param name="theme">The theme.</param>
		/// <param name="value">The value.</param>
		public ThemeDefaultValueAttribute( string theme, string value )
			: base( value )
		{
			mTheme = theme;
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="ThemeDefaultValueAttribute"/> class.
		/// </summary>
		/// <param name="theme">The theme.</param>
		/// <param name="type">The type.</param>
		/// <param name="value">The value.</param>
		public ThemeDefaultValueAttribute( string theme, Type type, string value )
			: base( type, value )
		{
			// For types with no constant form, the base class converts the string through the
			// type's converter using the invariant culture, for example typeof(Color) with "Red".
			// If conversion fails the value stays null, which the filters treat as no default.
			mTheme = theme;
		}

		/// <summary>
		/// Gets or sets the theme.
		/// </summary>
		/// <value>The theme.</value>
		public string Theme
		{
			get
			{
				return mTheme;
			}
			// Settable, so a named argument can replace the theme given to the constructor.
			set
			{
				mTheme = value;
			}
		}
	}
}
