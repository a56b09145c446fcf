using System;
using System.Reflection;

namespace DALLEDEX.T4Grid.Configuration
{
	/// <summary>
	/// Class PropertyParameter.  Implements the IConfigParameter interface for a .Net class property.
	/// </summary>
	public sealed class PropertyParameter : IParameter
	{
		private object mOwner;
		private PropertyInfo mPropertyInfo;

    /// <summary>
    /// Creates the property parameter.
    /// </summary>
    /// <param name="owner">The owner.</param>
    /// <param name="pi">The pi.</param>
    /// <param name="fordefaults">if set to <c>true</c> [fordefaults].</param>
    /// <returns>IParameter.</returns>
    public static IParameter CreatePropertyParameter( object owner, PropertyInfo pi, bool fordefaults )
		{
			return new PropertyParameter( owner, pi );
		}

		internal PropertyParameter( object owner, PropertyInfo pi )
		{
			mOwner = owner;
			mPropertyInfo = pi;
		}

    /// <summary>
    /// Gets the property information.
    /// </summary>
    /// <value>The property information.</value>
    public PropertyInfo PropertyInfo
    {
      get
      {
        return mPropertyInfo;
      }
    }

		/// <summary>
		/// Gets the unique parameter identifier.
		/// </summary>
		/// <value>The unique parameter identifier.</value>
		public string Id
		{
			get
			{
				// Id is the bare property name, so two owners exposing the same property share an
				// Id.
				return mPropertyInfo.Name;
			}
		}

		/// <summary>
		/// Gets type of the underlying parameter.
		/// </summary>
		/// <value>Type of the parameter.</value>
		public Type ParameterType
		{
			get
			{
				return mPropertyInfo.PropertyType;
			}
		}

		/// <summary>
		/// Gets the value from the attached object.
		/// </summary>
		/// <returns>The value.</returns>
		public object GetValue()
		{
			// No index arguments are passed, so indexed properties are not supported.
			return mPropertyInfo.GetValue( mOwner , null );
		}

		/// <summary>
		/// Sets the value to the attached object's property.
		/// </summary>
		/// <param name="value">The value to set.</param>
		/// <returns><c>true</c> if successful, <c>false</c> otherwise.</returns>
		public bool SetValue( object value )
		{
			// A read-only property reports false without throwing.
			if ( mPropertyInfo.CanWrite )
			{
				object v = value;
				// A value already of the property type, or a subtype, is set as is. Other values
				// go through Convert.ChangeType, so a double 2.0 into an int property becomes 2.
				// Generic property types such as Nullable<int> skip conversion, so their value
				// must already fit. A failed conversion throws rather than returning false.
				if ( !( mPropertyInfo.PropertyType.IsGenericType ) && !( mPropertyInfo.PropertyType.IsInstanceOfType( v ) ) )
				{
					v = Convert.ChangeType( value, mPropertyInfo.PropertyType );
				}
				mPropertyInfo.SetValue( mOwner, v, null );
				return true;
			}
			else
				return false;
		}

		/// <summary>
		/// Gets the default value for the property.
		/// </summary>
		/// <returns>The default value for the property.</returns>
		public object GetDefaultValue()
		{
			// The default is looked up by owner and property name, not by PropertyInfo.
			return ConfigUtil.GetDefaultValue( mOwner, mPropertyInfo.Name );
		}
	}
}
