using System.Drawing;

namespace DALLEDEX.T4Grid.Types.Extensions
{
	public static class PointExtensions
	{
		/// <summary>
		/// Adds <paramref name="b"/> to the current point, and returns the result.
		/// </summary>
		/// <param name="a"></param>
		/// <param name="b"></param>
		/// <returns></returns>
		public static Point Add(this Point a, Point b)
		{
			// No overflow checking is done, so the coordinates wrap if they go past the range of
			// int.
			return new Point(a.X + b.X, a.Y + b.Y);
		}

		/// <summary>
		/// Subtracts <paramref name="b"/> from the current point, and returns the result.
		/// </summary>
		/// <param name="a"></param>
		/// <param name="b"></param>
		/// <returns></returns>
		public static Point Subtract(this Point a, Point b)
		{
			return new Point(a.X - b.X, a.Y - b.Y);
		}
	}
}
