using System;

namespace DALLEDEX.T4Grid.Configuration
{
	/// <summary>
	/// When a PropertyConfigAttribute is applied, the class should implement a method like this that will be reflectively invoked after a change to the
	/// decorated property.  The method should have the following signature:
	/// public bool Recompute_PropertyName( object OldValue, object NewValue )
	/// Where we replace 'PropertyName' with the name of the property we desire an update on post-change.
	/// </summary>
	[AttributeUsage( AttributeTargets.Property, Inherited = true, AllowMultiple = true )]
	public class RecomputeOnChangeAttribute : Attribute
	{
		//	Public constructor left for default;
	}
}
