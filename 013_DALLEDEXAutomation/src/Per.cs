/// <summary>
/// Order rate unit.
/// </summary>
internal enum Per
{
	/// <summary>
	/// No explicit values, so member order sets the underlying numbers 0, 1 and 2.
	/// </summary>
	Hour,

	Day,

	Ever,
}
