using System.Reflection;

namespace DALLEDEX.T4Grid.Configuration
{
	/// <summary>
	/// Class DisplayThemeDefaultValueFilter.
	/// </summary>
	public class DisplayThemeDefaultValueFilter : IDefaultValueFilter
	{
		/// <summary>
		/// Compared by exact, case-sensitive string equality with each attribute's Theme.
		/// </summary>
		private string mTheme;

		/// <summary>
		/// Initializes a new instance of the <see cref="DisplayThemeDefaultValueFilter"/> class.
		/// </summary>
		/// <param name="theme">The default theme name</param>
		public DisplayThemeDefaultValueFilter( string theme )
		{
			mTheme = theme;
		}

		/// <summary>
		/// Gets the default value for a property.  Implementations of this interface will search the property for any matching
		/// attributes that indicate it is a default value for the current theme.
		/// </summary>
		/// <param name="configobject">The object implementing the property.</param>
		/// <param name="pi">The <see cref="System.Reflection.PropertyInfo"/> of the property.</param>
		/// <returns>The default value for the property.</returns>
		public object GetDefaultValue( object configobject, PropertyInfo pi )
		{
			//	look for a default value attribute for the theme
			object[] attrs = pi.GetCustomAttributes( typeof( ThemeDefaultValueAttribute ), true );
			// Inherited attributes are included. The first match returned wins, so any further
			// entry for the same theme is ignored.
			foreach ( object attr in attrs )
			{
				ThemeDefaultValueAttribute tattr = attr as ThemeDefaultValueAttribute;
				if ( tattr.Theme == mTheme )
					return tattr.Value;
			}

			// Null is the no-default signal, so a theme default whose value is null cannot be told
			// apart from no default.
			return null;			//	NULL means no default
		}
	}
}
