namespace DALLEDEX.T4Grid.Configuration
{
	/// <summary>
	/// Wrapper object used to display enumerated values.
	/// </summary>
	public class EnumValue
	{
		/// <summary>
		/// Prepares the EnumValue instance to display.
		/// </summary>
		public readonly string Text;

		/// <summary>
		/// Readonly value of the enumerated value.
		/// </summary>
		public readonly object Value;
		/// <summary>
		/// Only this assembly creates instances. ToString returns Text, so a bound control lists
		/// the display text rather than the raw value.
		/// </summary>
		internal EnumValue( string display, object val )
		{
			Text = display;
			Value = val;
		}

		/// <summary>
		/// Returns the textual display.
		/// </summary>
		/// <returns>Text that can be displayed.</returns>
		public override string ToString()
		{
			return Text;
		}
	}

	/// <summary>
	/// Generic Wrapper object used to display enumerated values.
	/// </summary>
	/// <typeparam name="T">The type of the enumerated values.</typeparam>
	public class EnumValue<T>
	{
		/// <summary>
		/// Prepares the EnumValue instance to display.
		/// </summary>
		public readonly string Text;

		/// <summary>
		/// Readonly value of the enumerated value.
		/// </summary>
		public readonly T Value;
		/// <summary>
		/// Same pairing with a typed value, so callers read Value without a cast.
		/// </summary>
		internal EnumValue( string display, T val )
		{
			Text = display;
			Value = val;
		}

		/// <summary>
		/// Returns the textual display.
		/// </summary>
		/// <returns>Text that can be displayed.</returns>
		public override string ToString()
		{
			return Text;
		}
	}
}
