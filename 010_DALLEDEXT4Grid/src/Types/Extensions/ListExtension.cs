using System;
using System.Collections.Generic;
using System.Linq;

namespace DALLEDEX.T4Grid.Types.Extensions
{
	public static class ListExtension
	{
		public static List<T> Flatten<T>(this List<List<T>> nested, Comparison<T> comparer)
		{
			// A single inner list is returned as it is, not copied and not sorted with the
			// comparer.
			if(nested.Count == 1)
				return nested[0];

			var result = new List<T>();
			foreach(var list in nested)
				foreach(var item in list)
					result.Add(item);
			// List.Sort is not stable, so items that compare equal may come out in any order.
			result.Sort(comparer);
			return result;
		}

		/// <summary>
		/// Stable, in-place, sort.
		/// </summary>
		/// <typeparam name="T"></typeparam>
		/// <param name="list"></param>
		/// <exception cref="ArgumentNullException">list == null</exception>
		public static void StableSortInPlace<T>(this IList<T> list)
		{
			StableSortInPlace(list, Comparer<T>.Default);
		}

		/// <summary>
		/// Stable, in-place, sort, using a lambda comparision.
		/// </summary>
		public static void StableSortInPlace<T>(this IList<T> list, Comparison<T> comp)
		{
			// The lambda is wrapped so that both overloads share the same implementation.
			StableSortInPlace(list, new ComparisionComparer<T>(comp));
		}


		/// <summary>
		/// Stable, in-place, sort.
		/// </summary>
		/// <typeparam name="T"></typeparam>
		/// <param name="list"></param>
		/// <param name="comparer"></param>
		/// <exception cref="ArgumentNullException">list == null</exception>
		/// <exception cref="ArgumentNullException">comparer == null</exception>
		/// <exception cref="ArgumentException">list is read only</exception>
		public static void StableSortInPlace<T>(this IList<T> list, IComparer<T> comparer)
		{
			if(list == null)
				throw new ArgumentNullException("list");
			if(comparer == null)
				throw new ArgumentNullException("comparer");
			// A read-only list is rejected up front, because the sort writes into the list.
			if(list.IsReadOnly)
				throw new ArgumentException("The list may be read only.", "list");

			// Do the equiv of Tuple<int, T>, but use two arrays so that
			// we don't allocate a Tuple class & an iterating task list.
			var indexes = new int[list.Count];
			for(var i = 0; i < indexes.Length; i++)
				indexes[i] = i;

			// Setup for quick sort. Pending segments are kept on a task stack.
			var tasksLeft = new int[32];
			var tasksRight = new int[32];
			var sp = 0;
			var left = 0;
			// An empty list gives right = -1, and a single item gives left == right. Both fall
			// through to the pop branch and end at once.
			var right = list.Count - 1;

			while(true)
			{
				if(left == right - 1)   // Sorting two elements
				{
					var valueLeft = list[left];
					var indexLeft = indexes[left];

					var valueRight = list[right];
					var indexRight = indexes[right];

					var compareResult = comparer.Compare(valueLeft, valueRight);

					if(compareResult > 0 || (compareResult == 0 && indexLeft > indexRight))
					{
						// Swap items & indexes.
						list[right] = valueLeft;
						indexes[right] = indexLeft;

						list[left] = valueRight;
						indexes[left] = indexRight;
					}

					// Setting left to right marks the segment as finished, so the next pass pops a
					// pending task.
					left = right;
					continue;
				}

				if(left < right)        // Sorting at least 3 elements
				{
					// Select a pivot with using a median-of-3
					var middle = left + ((right - left) / 2);

					var valueLeft = list[left];
					var valueMiddle = list[middle];
					var valueRight = list[right];

					var indexLeft = indexes[left];
					var indexMiddle = indexes[middle];
					var indexRight = indexes[right];

					// Compare left to middle
					int compareResult;
					// The first three comparisons order the left, middle and right items, with
					// ties ordered by original index. The median of the three becomes the pivot.
					if((compareResult = comparer.Compare(valueLeft, valueMiddle)) > 0 ||
						(compareResult == 0 && indexLeft > indexMiddle))
					{
						// Swap left & middle
						var swapValue = valueLeft; valueLeft = valueMiddle; valueMiddle = swapValue;
						var swapIndex = indexLeft; indexLeft = indexMiddle; indexMiddle = swapIndex;
					}

					// Compare left to right
					if((compareResult = comparer.Compare(valueLeft, valueRight)) > 0 ||
						(compareResult == 0 && indexLeft > indexRight))
					{
						// The right is smaller than both left and middle, so
						// rotate it to the front.
						var swapValue = valueRight; valueRight = valueMiddle; valueMiddle = valueLeft; valueLeft = swapValue;
						var swapIndex = indexRight; indexRight = indexMiddle; indexMiddle = indexLeft; indexLeft = swapIndex;
					}
					else // Compare middle <-> right
					{
						// At this point, left is the smallest; order middle & right.
						if((compareResult = comparer.Compare(valueMiddle, valueRight)) > 0 ||
							(compareResult == 0 && indexMiddle > indexRight))
						{
							// Swap middle & right
							var swapValue = valueMiddle; valueMiddle = valueRight; valueRight = swapValue;
							var swapIndex = indexMiddle; indexMiddle = indexRight; indexRight = swapIndex;
						}
					}

					// If there are only three elements, we're done. We already did the
					// swaps above.
					if(left == right - 2)
					{
						list[left] = valueLeft; list[middle] = valueMiddle; list[right] = valueRight;
						indexes[left] = indexLeft; indexes[middle] = indexMiddle; indexes[right] = indexRight;

						left = right;       // Force the task stack to pop or end.
						continue;
					}

					// Save the left & right pivot
					list[left] = valueLeft;
					indexes[left] = indexLeft;

					// The slot at middle temporarily holds the largest value. It is scanned like
					// any other item.
					list[middle] = valueRight;
					indexes[middle] = indexRight;

					list[right] = valueMiddle;
					indexes[right] = indexMiddle;

					// Now partition the items
					var pi = left;
					var pj = right;
					T valI;
					int indI;
					while(true)
					{
						// Find the first item on the left >= the pivot
						pi++;
						valI = list[pi];
						indI = indexes[pi];
						// Items are compared as (value, original index) pairs, so no two items are
						// ever equal and equal keys keep their input order.
						if((compareResult = comparer.Compare(valI, valueMiddle)) < 0 || (compareResult == 0 && indI < indexMiddle))
							continue;

						// Find the first item from the right <= the pivot
						T valJ;
						int indJ;
						do
						{
							pj--;
							valJ = list[pj];
							indJ = indexes[pj];
						}
						while((compareResult = comparer.Compare(valJ, valueMiddle)) > 0 || (compareResult == 0 && indJ > indexMiddle));

						// Once the two scans have crossed, we're done.
						if(pj < pi)
							break;

						// Swap those items for the next round.
						list[pi] = valJ;
						indexes[pi] = indJ;

						list[pj] = valI;
						indexes[pj] = indI;
					}

					// Put the items in their place
					list[right] = valI;
					indexes[right] = indI;

					list[pi] = valueMiddle;
					indexes[pi] = indexMiddle;

					pi++;

					// The larger side is pushed onto the task stack and the loop continues on the
					// smaller side.
					if((pj - left) > (right - pi))
					{
						tasksLeft[sp] = left;
						tasksRight[sp] = pj;

						left = pi;
					}
					else
					{
						tasksLeft[sp] = pi;
						tasksRight[sp] = right;

						right = pj;
					}
					sp++;
				}
				else
				{
					// When the stack is empty, every segment has been sorted.
					if(sp <= 0)
						break;
					sp--;

					left = tasksLeft[sp];
					right = tasksRight[sp];
				}
			}
		}
	}
}
