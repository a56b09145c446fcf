using System;

namespace DALLEDEX.T4Grid.Types.Extensions
{
	public static class TypeExtensions
	{
		/// <summary>
		/// Determines whether <paramref name="toCheck"/> is, or derives from, the generic type <paramref name="generic"/>.
		/// </summary>
		/// <param name="toCheck">To check.</param>
		/// <param name="generic">Generic.</param>
		public static bool IsSubclassOfRawGeneric(this Type toCheck, Type generic)
		{
			// Only the class chain is walked. Interfaces are never matched, and neither is object
			// itself.
			while(toCheck != null && toCheck != typeof(object))
			{
				// A constructed type such as List<int> is reduced to its open definition List<>
				// before the comparison.
				var cur = toCheck.IsGenericType ? toCheck.GetGenericTypeDefinition() : toCheck;
				if(generic == cur)
					return true;

				toCheck = toCheck.BaseType;
			}
			return false;
		}
	}
}
