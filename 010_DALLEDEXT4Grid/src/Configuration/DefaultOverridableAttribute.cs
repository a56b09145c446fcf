using System;

namespace DALLEDEX.T4Grid.Configuration
{
	/// <summary>
	/// Specifies whether the particular property should be overriden by the application
	/// default.  Apply this attribute with a value of false to any property you do not 
	/// want to be overridden with the application default.  For example, size & position properties
	/// might not be appropriate to be overridden by the default configuration and these should be decorated
	/// with this attribute set to false.  Otherwise, when the default configuration is reloaded, the UI position/size 
	/// would be changed as well.
	/// </summary>
	[AttributeUsage( AttributeTargets.All, Inherited = true, AllowMultiple = false )]
	public class DefaultOverridableAttribute : Attribute
	{
		private bool mAllowed;

		/// <summary>
		/// Initializes a new instance of the <see cref="DefaultOverridableAttribute"/> class.
		/// </summary>
		/// <param name="allowed">if set to <c>true</c> [allowed].</param>
		public DefaultOverridableAttribute( bool allowed )
		{
			mAllowed = allowed;
		}

		/// <summary>
		/// Read-only, fixed when the attribute is applied. A value of false keeps the property out
		/// of default reloads, so state such as size and position survives a reload.
		/// </summary>
		public bool Allowed
		{
			get
			{
				return mAllowed;
			}
		}
	}
}
