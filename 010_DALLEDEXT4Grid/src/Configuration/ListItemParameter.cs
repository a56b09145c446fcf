using System;
using System.Collections;

namespace DALLEDEX.T4Grid.Configuration
{
	/// <summary>
	/// IParameter implementation for IList items.
	/// </summary>
	public sealed class ListItemParameter : IParameter
	{
		/// <summary>
		/// The index is fixed at construction. Inserting or removing earlier items shifts which
		/// element this wrapper reads and writes.
		/// </summary>
		private readonly string mName;
		private readonly IList mList;
		private readonly int mIndex;

		/// <summary>
		/// Initializes a new instance of the <see cref="ListItemParameter"/> class.
		/// </summary>
		/// <param name="name">Name of the parameter.</param>
		/// <param name="list">The list that hosts the parameter at the supplied <paramref name="index"/></param>
		/// <param name="index">The index of the parameter within the <paramref name="list"/>.</param>
		/// <param name="itemType">Type of the item.</param>
		public ListItemParameter( string name, IList list, int index, Type itemType )
		{
			mName = name;
			mList = list;
			mIndex = index;
			ParameterType = itemType;
		}

		/// <summary>
		/// Gets the unique parameter identifier.
		/// </summary>
		/// <value>The unique identifier.</value>
		public string Id
		{
			get
			{
				// For example, name "Colors" at index 2 gives "Colors[2]".
				return $"{mName}[{mIndex}]";
			}
		}

		/// <summary>
		/// Gets type of the underlying parameter.
		/// </summary>
		/// <value>The type of the parameter.</value>
		public Type ParameterType
		{
			get;
		}

		/// <summary>
		/// Gets the default value for the parameter.
		/// </summary>
		/// <returns>The default value for the parameter.</returns>
		public object GetDefaultValue()
		{
			// Value types default to their zero value, such as 0 or false. Reference types default
			// to null.
			return ParameterType.IsValueType ? Activator.CreateInstance(ParameterType) : null;
		}

		/// <summary>
		/// Gets the value from the underlying list.
		/// </summary>
		/// <returns>The value.</returns>
		public object GetValue()
		{
			return mList[mIndex];
		}

		/// <summary>
		/// Sets the value.
		/// </summary>
		/// <param name="value">The value to set.</param>
		/// <returns><c>true</c> if [successful]; otherwise, <c>false</c>.</returns>
		public bool SetValue( object value )
		{
			// Only an exact type match, or null for a reference type, is accepted. A subclass, or a
			// value that would need conversion, returns false without writing. A list that refuses
			// the write is traced and also reported as false.
			if ( value == null ? !ParameterType.IsValueType : value.GetType() == ParameterType )
			{
				try
				{
					mList[mIndex] = Convert.ChangeType( value, ParameterType );
					return true;
				}
				catch ( Exception ex )
				{
					Tracing.ErrorTrace( "ListItemParameter.SetValue(), ID: {0}, Error: {1}", Id, ex );
				}
			}
			return false;
		}
	}
}
