using System;

namespace DALLEDEX.T4Grid.Configuration
{
	/// <summary>
	/// The preceding property should include its configuration in the configuration.
	/// </summary>
	[AttributeUsage( AttributeTargets.Property, Inherited = true, AllowMultiple = false )]
	public class IncludeConfigAttribute : Attribute
	{
		/// <summary>
		/// Creates a new instance of the <see cref="IncludeConfigAttribute"/>.
		/// </summary>
		public IncludeConfigAttribute()
		{
		}
	}

  /// <summary>
  /// Class IncludeConfigsAttribute.
  /// </summary>
  [AttributeUsage(AttributeTargets.Property, Inherited = true, AllowMultiple = false)]
  public class IncludeConfigsAttribute : Attribute
  {
    /// <summary>
    /// Initializes a new instance of the <see cref="IncludeConfigsAttribute"/> class.
    /// </summary>
    public IncludeConfigsAttribute()
    {
    }
  }
}
