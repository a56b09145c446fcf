/*
 * Tests whether a BorderSide value has every flag of another set.
 */
using DALLEDEX.T4Grid;

namespace DALLEDEX.T4Grid.Matrix
{
	public static class Extensions
	{
		public static bool Contains(this BorderSide value, BorderSide side)
		{
			return (value & side) == side;
		}
	}

}
