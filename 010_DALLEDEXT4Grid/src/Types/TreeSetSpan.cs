/*
 * Keeps ISpannable items in a red-black tree ordered by ItemComparer. Each node caches its
 * subtree's item count and summed Span, so a position lookup or a span-offset lookup is a single
 * root-to-leaf descent. Add and Remove adjust those cached values along the path between the
 * changed node and the root. RotateLeft and RotateRight recompute them for the two nodes they
 * move, so every rebalancing step keeps Count and TotalSpan consistent. Ordered walks step to
 * in-order successors through Parent links or an explicit stack rather than recursion. Key-based
 * lookups compare a TKey against stored items through the non-generic IComparer view of
 * ItemComparer and throw InvalidOperationException when it is missing.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using DALLEDEX.T4Grid.Configuration;

namespace DALLEDEX.T4Grid.Types
{
	/// <summary>
	/// TreeSetSpan is a red-black tree that maintains a reference to the total amount of span underneath each node.
	/// This allows for fast determination of span indexes and begins-ends to find database row offsets.
	/// </summary>
	public sealed class TreeSetSpan<T> : ICollection<T>, IEnumerable<T> where T : ISpannable
	{
		#region Fields

		/// <summary>
		/// Orders every insert, search and walk. The key-based methods also cast it to the
		/// non-generic IComparer and call Compare(key, item).
		/// </summary>
		private IComparer<T> ItemComparer;
		/// <summary>
		/// Null when the collection is empty, otherwise the top node of the tree.
		/// </summary>
		private Node<T> RootNode;

		#endregion

		#region Constructor

		/// <summary>
		/// Comparer&lt;T&gt;.Default also implements the non-generic IComparer, so the key-based
		/// methods do not throw InvalidOperationException for a tree built here.
		/// </summary>
		public TreeSetSpan()
		{
			ItemComparer = Comparer<T>.Default;
			RootNode = null;
		}

		public TreeSetSpan(SortDirection sortdir)
		{
			if (sortdir == SortDirection.Descending)
			{
				ItemComparer = new ReverseComparer<T>(Comparer<T>.Default);
			}
			else
			{
				ItemComparer = Comparer<T>.Default;
			}

			RootNode = null;
		}

		public TreeSetSpan(IComparer<T> comparer)
		{
			// A comparer that already implements the non-generic IComparer is kept as is, so the
			// key-based methods can call it with keys. Any other comparer is wrapped in
			// ComparerComparer, whose Comparer<T> base supplies IComparer while the ordering still
			// comes from the given comparer.
			if (comparer is System.Collections.IComparer)
			{
				ItemComparer = comparer;
			}
			else
			{
				ItemComparer = new ComparerComparer<T>(comparer);
			}
			RootNode = null;
		}

		public TreeSetSpan(Comparison<T> comparison)
		{
			// Whether the key-based methods accept this tree depends on ComparisionComparer
			// implementing the non-generic IComparer.
			ItemComparer = new ComparisionComparer<T>(comparison);
			RootNode = null;
		}

		#endregion

		#region Properties

		/// <summary>
		/// Exposes the root to the TreeSetSpan extension methods, which run their own descents over
		/// the Node fields.
		/// </summary>
		internal Node<T> Root
		{
			get { return RootNode; }
		}

		public IComparer<T> Comparer
		{
			get { return ItemComparer; }
		}

		public int Count
		{
			// The root's cached subtree count is the size of the whole collection, so this is
			// constant time; an empty tree reports 0.
			get
			{
				if (RootNode != null)
				{
					return RootNode.Count;
				}
				return 0;
			}
		}

		#region Indexing

		/// <summary>
		/// Returns the zero-based sorted position of the item comparing equal to value, or -1 when
		/// there is none, value is null or the tree is empty. accumndx counts the items known to
		/// precede the current subtree, so a node's position is accumndx plus its left subtree's
		/// count. For items 10, 20, 30 with 20 at the root, IndexOf(30) goes right from 20 with
		/// accumndx 2 and returns 2 at 30.
		/// </summary>
		public int IndexOf(T value)
		{
			if (value == null || RootNode == null)
			{
				return -1;
			}

			Node<T> curr = RootNode;
			int accumndx = 0;
			while (curr != null)
			{
				int ndx = accumndx + ((curr.Left != null) ? curr.Left.Count : 0);
				int c = ItemComparer.Compare(value, curr.Item);
				if (c == 0)
				{
					return ndx;
				}
				else if (c < 0)
				{
					curr = curr.Left;
				}
				else
				{
					// Stepping right passes over the left subtree and the current node, so both
					// are added to the count of preceding items.
					accumndx += 1 + ((curr.Left != null) ? curr.Left.Count : 0);
					curr = curr.Right;
				}
			}
			return -1;
		}

		/// <summary>
		/// Returns the stored instance that compares equal to value, which can be a different
		/// object from the argument; returns default(T) when nothing matches.
		/// </summary>
		public T GetExistingValue(T value)
		{
			if (value == null || RootNode == null)
			{
				return default(T);
			}

			Node<T> curr = RootNode;
			while (curr != null)
			{
				int c = ItemComparer.Compare(value, curr.Item);
				if (c == 0)
				{
					return curr.Item;
				}
				else if (c < 0)
				{
					curr = curr.Left;
				}
				else
				{
					curr = curr.Right;
				}
			}
			return default(T);
		}

		/// <summary>
		/// Finds the item at a sorted position by steering with left-subtree counts, accumulating
		/// them the same way IndexOf does. Positions outside 0..Count-1 throw
		/// IndexOutOfRangeException.
		/// </summary>
		public T this[int index]
		{
			get
			{
				if (RootNode == null || index < 0 || index >= RootNode.Count)
				{
					throw new IndexOutOfRangeException("Index is out of range of the values in the collection.");
				}

				Node<T> curr = RootNode;
				int accumndx = 0;
				while (curr != null)
				{
					int ndx = accumndx + ((curr.Left != null) ? curr.Left.Count : 0);
					if (index == ndx)
					{
						return curr.Item;
					}
					else if (index < ndx)
					{
						curr = curr.Left;
					}
					else
					{
						accumndx += 1 + ((curr.Left != null) ? curr.Left.Count : 0);
						curr = curr.Right;
					}
				}
				// Reached only if the descent runs out of nodes, which the range check above rules
				// out while the cached counts match the tree's shape.
				throw new IndexOutOfRangeException("Index is out of range of the values in the collection.");
			}
		}

		#endregion

		#region IReadOnlyCollection

		public bool IsReadOnly { get { return false; } }

		#endregion

		#endregion

		#region Methods

		/// <summary>
		/// Dropping the root detaches every node at once; Count and TotalSpan then read 0.
		/// </summary>
		public void Clear()
		{
			RootNode = null;
		}

		public T GetFirstItem()
		{
			if (RootNode == null)
			{
				return default(T);
			}

			Node<T> curr = RootNode;
			while (curr.Left != null)
			{
				curr = curr.Left;
			}
			return curr.Item;
		}

		public T GetLastItem()
		{
			if (RootNode == null)
			{
				return default(T);
			}

			Node<T> curr = RootNode;
			while (curr.Right != null)
			{
				curr = curr.Right;
			}
			return curr.Item;
		}

		public IEnumerable<T> GetRange(T start, T end)
		{
			return GetRange(start, end, RangeType.Enclosed);
		}

		/// <summary>
		/// Lazily yields stored items in order between start and end, swapping the two first if
		/// start sorts after end. The first phase descends to the first item to emit; the second
		/// steps through in-order successors until it passes end. With items 10, 20, 30, 40,
		/// GetRange(15, 35) yields 20 and 30 when Enclosed. Extended also yields 10, the item just
		/// below start, and 40, the first item past end.
		/// </summary>
		public IEnumerable<T> GetRange(T start, T end, RangeType rangetype)
		{
			if (RootNode == null)
			{
				yield break;
			}

			T startval = start;
			T endval = end;
			if (ItemComparer.Compare(startval, endval) > 0)
			{
				startval = end;
				endval = start;
			}

			// When this descent stops, Enclosed sits on the smallest item not below startval, or
			// on null when every item is below it. Extended sits on the largest item below
			// startval when one exists, otherwise on the smallest item.
			Node<T> curr = RootNode;
			while (curr != null)
			{
				int cstart = ItemComparer.Compare(startval, curr.Item);
				if (cstart == 0)
				{
					break;
				}
				else if (cstart < 0)
				{
					if (curr.Left != null)
					{
						curr = curr.Left;
					}
					else if (rangetype == RangeType.Extended &&
						curr.Parent != null &&
							curr == curr.Parent.Right)
					{
						// A right child with no left child has its parent as the nearest smaller
						// item, so Extended starts one item before startval.
						curr = curr.Parent;
						break;
					}
					else if (rangetype == RangeType.Extended &&
						curr.Parent != null &&
							curr == curr.Parent.Left)
					{
						// For a left child, climb past left links. The parent of the first
						// ancestor that is a right child is the nearest smaller item. If there is
						// no such ancestor, startval is below every item and curr stays on the
						// smallest item.
						Node<T> node = curr;
						while (node.Parent != null && node == node.Parent.Left)
						{
							node = node.Parent;
						}
						if (node.Parent != null && node == node.Parent.Right)
						{
							curr = node.Parent;
							break;
						}
						break;
					}
					else
					{
						break;
					}
				}
				else
				{
					if (curr.Right != null)
					{
						curr = curr.Right;
					}
					else if (rangetype != RangeType.Extended)
					{
						// Enclosed with no right child: the successor is the parent of the first
						// ancestor that is a left child. If there is none, startval exceeds every
						// item and nothing is yielded.
						while (curr.Parent != null && curr == curr.Parent.Right)
						{
							curr = curr.Parent;
						}

						if (curr.Parent != null && curr == curr.Parent.Left)
						{
							curr = curr.Parent;
							break;
						}
						else
						{
							curr = null;
							break;
						}
					}
					else
					{
						// Extended keeps this node, which is the largest item below startval.
						break;
					}
				}
			}

			while (curr != null)
			{
				Node<T> node = curr;
				// Items are emitted until one reaches endval. An exact match is emitted and stops
				// the walk; a larger item is emitted only for Extended.
				int cend = ItemComparer.Compare(node.Item, endval);
				if (cend == 0)
				{
					yield return node.Item;
					yield break;
				}
				else if (cend > 0)
				{
					if (rangetype == RangeType.Extended)
					{
						yield return node.Item;
						yield break;
					}
					else
					{
						yield break;
					}
				}
				else
				{
					yield return curr.Item;
					// The in-order successor is the leftmost node of the right subtree, or else
					// the parent of the first ancestor that is a left child. curr becomes null
					// once the last item has been emitted.
					if (curr.Right != null)
					{
						curr = curr.Right;
						while (curr.Left != null)
						{
							curr = curr.Left;
						}
					}
					else if (curr.Parent != null && curr == curr.Parent.Left)
					{
						curr = curr.Parent;
					}
					else
					{
						while (curr.Parent != null && curr == curr.Parent.Right)
						{
							curr = curr.Parent;
						}
						if (curr.Parent != null && curr == curr.Parent.Left)
						{
							curr = curr.Parent;
						}
						else
						{
							curr = null;
						}
					}
				}
			}
		}

		/// <summary>
		/// An empty tree prints &lt;empty&gt;; otherwise PrintNode produces one line per node in
		/// pre-order.
		/// </summary>
		public override string ToString()
		{
			if (RootNode == null)
			{
				return "<empty>";
			}
			return PrintNode(RootNode);
		}

		#region FindItem

		/// <summary>
		/// Locate the item matching key using the ItemComparer comparer.
		/// </summary>
		public T FindItem<TKey>(TKey key)
		{
			// Keys are compared through the non-generic IComparer as Compare(key, item), so the
			// comparer must accept a TKey as its first argument and order keys consistently with
			// items. After the check, an empty tree skips the loop and returns default(T).
			System.Collections.IComparer keycomparer = ItemComparer as System.Collections.IComparer;
			if (keycomparer == null)
			{
				Tracing.ErrorTrace("TreeSetSpan.GetItem<TKey>(), In order to use this method, " + 
					"the TreeSetSpan must be constructed with an comparer that implements both " +
					"IComparer<T> and IComparer.");
				throw new InvalidOperationException("ItemComparer must implement IComparer in order to locate items by key.");
			}

			Node<T> curr = RootNode;
			while (curr != null)
			{
				int c = keycomparer.Compare(key, curr.Item);
				if (c == 0)
				{
					return curr.Item;
				}
				else if (c < 0)
				{
					curr = curr.Left;
				}
				else
				{
					curr = curr.Right;
				}
			}
			return default(T);
		}

		#endregion

		#region FindNextItem

		/// <summary>
		/// Returns the smallest item that sorts after key, whether or not key matches a stored
		/// item, or default(T) when there is none. For items 10, 20, 30, FindNextItem(20) and
		/// FindNextItem(25) both return 30, and FindNextItem(30) returns default(T).
		/// </summary>
		public T FindNextItem<TKey>(TKey key)
		{
			if (RootNode == null)
			{
				return default(T);
			}

			System.Collections.IComparer keycomparer = ItemComparer as System.Collections.IComparer;
			if (keycomparer == null)
			{
				Tracing.ErrorTrace("TreeSetSpan.GetNextItem<TKey>(), In order to use this method, " +
					"the TreeSetSpan must be constructed with an comparer that implements both " +
					"IComparer<T> and IComparer.");
				throw new InvalidOperationException("ItemComparer must implement IComparer in order to locate items by key.");
			}

			Node<T> curr = RootNode;
			// Holds every node where the descent turned left. Each of those items sorts after key,
			// and the top of the stack is the nearest one.
			Stack<Node<T>> nodestack = new Stack<Node<T>>();
			while (curr != null)
			{
				int c = keycomparer.Compare(key, curr.Item);
				if (c == 0)
				{
					break;
				}
				else if (c < 0)
				{
					nodestack.Push(curr);
					curr = curr.Left;
				}
				else
				{
					curr = curr.Right;
				}
			}

			// Entered only on an exact match and runs at most once, because every branch returns.
			// The successor is the leftmost node of the right subtree, or else the nearest stacked
			// ancestor.
			while (curr != null)
			{
				if (curr.Right != null)
				{
					curr = curr.Right;
					while (curr != null && curr.Left != null)
					{
						nodestack.Push(curr);
						curr = curr.Left;
					}
					return curr.Item;
				}
				else
				{
					if (nodestack.Count > 0)
					{
						curr = nodestack.Pop();
						return curr.Item;
					}
					else
					{
						return default(T);
					}
				}
			}
			// Key not stored: the node at the last left turn is the smallest larger item.
			return (nodestack.Count > 0) ? nodestack.Peek().Item : default(T);
		}

		#endregion

		/// <summary>
		/// Mirror of FindNextItem: returns the largest item that sorts before key, or default(T)
		/// when there is none. The stack holds nodes where the descent turned right, and an exact
		/// match uses the rightmost node of its left subtree. For items 10, 20, 30,
		/// FindPreviousItem(25) returns 20.
		/// </summary>
		public T FindPreviousItem<TKey>(TKey key)
		{
			if (RootNode == null)
			{
				return default(T);
			}

			System.Collections.IComparer keycomparer = ItemComparer as System.Collections.IComparer;
			if (keycomparer == null)
			{
				Tracing.ErrorTrace("TreeSetSpan.GetPreviousItem<TKey>(), In order to use this method, " +
					"the TreeSetSpan must be constructed with an comparer that implements both " +
					"IComparer<T> and IComparer.");
				throw new InvalidOperationException("ItemComparer must implement IComparer in order to locate items by key.");
			}

			Node<T> curr = RootNode;
			Stack<Node<T>> nodestack = new Stack<Node<T>>();
			while (curr != null)
			{
				int c = keycomparer.Compare(key, curr.Item);
				if (c == 0)
				{
					break;
				}
				else if (c < 0)
				{
					curr = curr.Left;
				}
				else
				{
					nodestack.Push(curr);
					curr = curr.Right;
				}
			}

			while (curr != null)
			{
				if (curr.Left != null)
				{
					curr = curr.Left;
					while (curr != null && curr.Right != null)
					{
						nodestack.Push(curr);
						curr = curr.Right;
					}
					return curr.Item;
				}
				else
				{
					if (nodestack.Count > 0)
					{
						curr = nodestack.Pop();
						return curr.Item;
					}
					else
					{
						return default(T);
					}
				}
			}
			return (nodestack.Count > 0) ? nodestack.Peek().Item : default(T);
		}

		/// <summary>
		/// Locate the index of the item matching key using the ItemComparer comparer.
		/// </summary>
		public int FindIndexOf<TKey>(TKey key)
		{
			// The comparer check runs before the null-key and empty-tree checks, so a comparer
			// without IComparer throws even on an empty tree. Positions are then accumulated as in
			// IndexOf, and -1 means no match.
			System.Collections.IComparer keycomparer = ItemComparer as System.Collections.IComparer;
			if (keycomparer == null)
			{
				Tracing.ErrorTrace("TreeSetSpan.IndexOf<TKey>(), In order to use this method, " +
					"the TreeSetSpan must be constructed with an comparer that implements both " +
					"IComparer<T> and IComparer.");
				throw new InvalidOperationException("ItemComparer must implement IComparer in order to locate items by key.");
			}

			if (key == null || RootNode == null)
			{
				return -1;
			}

			Node<T> curr = RootNode;
			int accumndx = 0;
			while (curr != null)
			{
				int ndx = accumndx + ((curr.Left != null) ? curr.Left.Count : 0);
				int c = keycomparer.Compare(key, curr.Item);
				if (c == 0)
				{
					return ndx;
				}
				else if (c < 0)
				{
					curr = curr.Left;
				}
				else
				{
					accumndx += 1 + ((curr.Left != null) ? curr.Left.Count : 0);
					curr = curr.Right;
				}
			}
			return -1;
		}
		/// <summary>
		/// Locate the index of the item matching key using the specified keycomparer comparer.
		/// </summary>
		public int FindIndexOf<TKey>(TKey key, Func<TKey, T, int> keycomparer)
		{
			// The delegate is called as keycomparer(key, item) and must return a negative value
			// when key sorts before item, in the tree's own order. No IComparer is needed for this
			// overload.
			if (key == null || RootNode == null)
			{
				return -1;
			}

			Node<T> curr = RootNode;
			int accumndx = 0;
			while (curr != null)
			{
				int ndx = accumndx + ((curr.Left != null) ? curr.Left.Count : 0);
				int c = keycomparer(key, curr.Item);
				if (c == 0)
				{
					return ndx;
				}
				else if (c < 0)
				{
					curr = curr.Left;
				}
				else
				{
					accumndx += 1 + ((curr.Left != null) ? curr.Left.Count : 0);
					curr = curr.Right;
				}
			}
			return -1;
		}

		#region FindRange

		/// <summary>
		/// Find all items within the specified range using the ItemComparer comparer against the range start and end.
		/// </summary>
		/// <typeparam name="TKey">Must implement IComparable</typeparam>
		public IEnumerable<T> FindRange<TKey>(Range<TKey> range) where TKey : IComparable<TKey>
		{
			// The Range overloads forward Start and End; the overloads without a rangetype use
			// Enclosed.
			return FindRange(range.Start, range.End, RangeType.Enclosed);
		}

		public IEnumerable<T> FindRange<TKey>(Range<TKey> range, RangeType rangetype) where TKey : IComparable<TKey>
		{
			return FindRange(range.Start, range.End, rangetype);
		}

		public IEnumerable<T> FindRange<TKey>(TKey start, TKey end) where TKey : IComparable<TKey>
		{
			return FindRange(start, end, RangeType.Enclosed);
		}

		public IEnumerable<T> FindRange<TKey>(TKey start, TKey end, RangeType rangetype) where TKey : IComparable<TKey>
		{
			// Because this is an iterator, none of the checks below, including the
			// InvalidOperationException, run until enumeration begins. An empty tree yields
			// nothing without the comparer being checked.
			if (RootNode == null)
			{
				yield break;
			}

			System.Collections.IComparer keycomparer = ItemComparer as System.Collections.IComparer;
			if (keycomparer == null)
			{
				Tracing.ErrorTrace("TreeSetSpan.GetRange<TKey>(), In order to use this method, " +
					"the TreeSetSpan must be constructed with an comparer that implements both " +
					"IComparer<T> and IComparer.");
				throw new InvalidOperationException("keycomparer must implement IComparer in order to locate items by key.");
			}

			TKey startkey = start;
			TKey endkey = end;
			// The comparer receives two keys here and key-item or item-key pairs below, so it must
			// order all three pairings consistently.
			if (keycomparer.Compare(startkey, endkey) > 0)
			{
				startkey = end;
				endkey = start;
			}

			// Same start-node descent and successor walk as GetRange, with keys in place of items,
			// and the same choice of first and last items for Enclosed and Extended.
			Node<T> curr = RootNode;
			while (curr != null)
			{
				int cstart = keycomparer.Compare(startkey, curr.Item);
				if (cstart == 0)
				{
					break;
				}
				else if (cstart < 0)
				{
					if (curr.Left != null)
					{
						curr = curr.Left;
					}
					else if (rangetype == RangeType.Extended && 
						curr.Parent != null && 
							curr == curr.Parent.Right)
					{
						curr = curr.Parent;
						break;
					}
					else if (rangetype == RangeType.Extended && 
						curr.Parent != null &&
							curr == curr.Parent.Left)
					{
						Node<T> node = curr;
						while (node.Parent != null && node == node.Parent.Left)
						{
							node = node.Parent;
						}
						if (node.Parent != null && node == node.Parent.Right)
						{
							curr = node.Parent;
							break;
						}
						break;
					}
					else
					{
						break;
					}
				}
				else
				{
					if (curr.Right != null)
					{
						curr = curr.Right;
					}
					else if (rangetype != RangeType.Extended)
					{
						while (curr.Parent != null && curr == curr.Parent.Right)
						{
							curr = curr.Parent;
						}

						if (curr.Parent != null && curr == curr.Parent.Left)
						{
							curr = curr.Parent;
							break;
						}
						else
						{
							curr = null;
							break;
						}
					}
					else
					{
						break;
					}
				}
			}

			while (curr != null)
			{
				Node<T> node = curr;
				// The item is the first argument here, so a positive result means the item sorts
				// after endkey.
				int cend = keycomparer.Compare(node.Item, endkey);
				if (cend == 0)
				{
					yield return node.Item;
					yield break;
				}
				else if (cend > 0)
				{
					if (rangetype == RangeType.Extended)
					{
						yield return node.Item;
						yield break;
					}
					else
					{
						yield break;
					}
				}
				else
				{
					yield return curr.Item;
					if (curr.Right != null)
					{
						curr = curr.Right;
						while (curr.Left != null)
						{
							curr = curr.Left;
						}
					}
					else if (curr.Parent != null && curr == curr.Parent.Left)
					{
						curr = curr.Parent;
					}
					else
					{
						while (curr.Parent != null && curr == curr.Parent.Right)
						{
							curr = curr.Parent;
						}
						if (curr.Parent != null && curr == curr.Parent.Left)
						{
							curr = curr.Parent;
						}
						else
						{
							curr = null;
						}
					}
				}
			}
		}

		#endregion

		/// <summary>
		/// Attempt to locate the item matching key using the ItemComparer comparer.
		/// </summary>
		public bool TryFindValue<TKey>(TKey key, out T value)
		{
			// Works like FindItem but reports absence through the return value; value is
			// default(T) when false. The comparer check throws before even an empty tree is
			// searched.
			System.Collections.IComparer keycomparer = ItemComparer as System.Collections.IComparer;
			if (keycomparer == null)
			{
				Tracing.ErrorTrace("TreeSetSpan.TryGetValue<TKey>(), In order to use this method, " + 
					"the TreeSetSpan must be constructed with an comparer that implements both " +
					"IComparer<T> and IComparer.");
				throw new InvalidOperationException("ItemComparer must implement IComparer in order to locate items by key.");
			}

			Node<T> curr = RootNode;
			while (curr != null)
			{
				int c = keycomparer.Compare(key, curr.Item);
				if (c == 0)
				{
					value = curr.Item;
					return true;
				}
				else if (c < 0)
				{
					curr = curr.Left;
				}
				else
				{
					curr = curr.Right;
				}
			}
			value = default(T);
			return false;
		}

		/// <summary>
		/// Returns the span total of a possibly missing subtree, so callers can add child spans
		/// without null checks.
		/// </summary>
		private static int NodeSpan<TT>(Node<TT> node)
		{
			if (node == null)
			{
				return 0;
			}
			return node.TotalSpan;
		}

		/// <summary>
		/// Lifts node's right child into node's place and moves that child's left subtree under
		/// node. Count and TotalSpan are recomputed for only these two nodes, because every other
		/// subtree keeps the same members.
		/// </summary>
		private void RotateLeft(Node<T> node)
		{
			Node<T> rightnode = node.Right;

			//Turn rightnode's left subtree into the node's right subtree
			node.Right = rightnode.Left;

			//Update node count
			node.Count = node.Count - rightnode.Count + ((node.Right != null) ? node.Right.Count : 0);
			// rightnode.Left still points at the moved subtree here, so this is the old rightnode
			// total plus node's new total minus the moved part. Example: node Count 5 with a left
			// subtree of 1 and rightnode Count 3 (children 1 and 1) gives node 5-3+1 = 3, then
			// rightnode 3+3-1 = 5.
			rightnode.Count = rightnode.Count + node.Count - ((rightnode.Left != null) ? rightnode.Left.Count : 0);

			//Update node span
			node.TotalSpan = node.TotalSpan - rightnode.TotalSpan + ((node.Right != null) ? node.Right.TotalSpan : 0);
			// Same arithmetic for spans. node must be updated first, because rightnode's new span
			// depends on node's new total.
			rightnode.TotalSpan = rightnode.TotalSpan + node.TotalSpan - ((rightnode.Left != null) ? rightnode.Left.TotalSpan : 0);

			if (rightnode.Left != null)
			{
				rightnode.Left.Parent = node;
			}

			if (rightnode != null)
			{
				rightnode.Parent = node.Parent;
			}

			//Update root
			if (node.Parent != null)
			{
				// The parent's link to node is redirected to rightnode; a node without a parent
				// was the root, so RootNode moves instead.
				if (node == node.Parent.Left)
				{
					node.Parent.Left = rightnode;
				}
				else
				{
					node.Parent.Right = rightnode;
				}
			}
			else
			{
				RootNode = rightnode;
			}

			//Rotate
			rightnode.Left = node;
			if (node != null)
			{
				node.Parent = rightnode;
			}
		}

		/// <summary>
		/// Mirror of RotateLeft: lifts node's left child into its place and moves that child's
		/// right subtree under node, using the same count and span arithmetic.
		/// </summary>
		private void RotateRight(Node<T> node)
		{
			Node<T> leftnode = node.Left;

			//Turn leftnode's right subtree into the node's left subtree
			node.Left = leftnode.Right;

			//Update node count
			node.Count = node.Count - leftnode.Count + ((node.Left != null) ? node.Left.Count : 0);
			leftnode.Count = leftnode.Count + node.Count - ((leftnode.Right != null) ? leftnode.Right.Count : 0);

			//Update node span
			node.TotalSpan = node.TotalSpan - leftnode.TotalSpan + ((node.Left != null) ? node.Left.TotalSpan : 0);
			leftnode.TotalSpan = leftnode.TotalSpan + node.TotalSpan - ((leftnode.Right != null) ? leftnode.Right.TotalSpan : 0);

			if (leftnode.Right != null)
			{
				leftnode.Right.Parent = node;
			}

			if (leftnode != null)
			{
				leftnode.Parent = node.Parent;
			}

			//Update root
			if (node.Parent != null)
			{
				if (node == node.Parent.Right)
				{
					node.Parent.Right = leftnode;
				}
				else
				{
					node.Parent.Left = leftnode;
				}
			}
			else
			{
				RootNode = leftnode;
			}

			//Rotate
			leftnode.Right = node;
			if (node != null)
			{
				node.Parent = leftnode;
			}
		}

		/// <summary>
		/// Builds one line per node in pre-order. Each line shows the item, its Count and its
		/// colour letter, then each child's item and colour, with * for a missing child.
		/// </summary>
		private string PrintNode(Node<T> n)
		{
			string nodestr = n.Item.ToString();
			string nodecolor = (n.Color == NodeColor.Black) ? "B" : "R";
			string leftstr = (n.Left != null) ? n.Left.Item.ToString() : "*";
			string leftcolor = " ";
			string rightstr = (n.Right != null) ? n.Right.Item.ToString() : "*";
			string rightcolor = " ";

			if (n.Left != null)
			{
				leftcolor = (n.Left.Color == NodeColor.Black) ? "B" : "R";
			}
			if (n.Right != null)
			{
				rightcolor = (n.Right.Color == NodeColor.Black) ? "B" : "R";
			}

			string output = string.Format("{0,4}{6,5} {1}   -   {2,4} {3}   -   {4,4} {5}\r\n", nodestr, nodecolor, leftstr, leftcolor, rightstr, rightcolor, n.Count);
			if (n.Left != null)
			{
				output += PrintNode(n.Left);
			}
			if (n.Right != null)
			{
				output += PrintNode(n.Right);
			}
			return output;
		}

		#region ICollection

		/// <summary>
		/// Adds an item to the collection, using the ItemComparer comparer to arrange item in the correct place relative to other items.
		/// </summary>
		public void Add(T value)
		{
			// The new node starts red with Count 1 and its own Span. Inserting red leaves black
			// heights unchanged, so only red-red conflicts need fixing afterwards.
			Node<T> item = new Node<T>(value);
			item.TotalSpan = value.Span;

			//standard insert
			if (RootNode == null)
			{
				//found a place to insert
				RootNode = item;
			}
			else
			{
				// Every node on the path is counted as gaining the new item before the comparison.
				// This keeps counts and spans right for a fresh insert without a second pass; the
				// equal case below takes those increments back.
				Node<T> curr = RootNode;
				while (curr != null)
				{
					//update counts
					curr.Count++;
					curr.TotalSpan += item.TotalSpan;

					int c = ItemComparer.Compare(item.Item, curr.Item);
					if (c == 0)
					{
						//Replace operation.
						//Offset change in count and TotalSpan of current node.

						//Remove the children contributions since they haven't changed
						int childspan = NodeSpan(curr.Left) + NodeSpan(curr.Right);

						//Old item span
						int spanoffset = curr.TotalSpan - item.TotalSpan - childspan;

						// Duplicate under ItemComparer: the stored item is replaced and nothing is
						// rebalanced. curr's TotalSpan now holds old span + child spans + new
						// span, so spanoffset is the old item's span. Example: old span 3, new
						// span 5 and children 4 gives 12-5-4 = 3, and curr becomes 9.
						curr.Item = value;
						curr.Count--;
						curr.TotalSpan = value.Span + childspan;
						
						//Offset slice counts
						curr = curr.Parent;
						// Each ancestor got +1 count and +new span on the way down. Undoing the
						// count and subtracting the old span leaves it changed by new span minus
						// old span; for example, 20 became 25 and ends at 22.
						while (curr != null)
						{
							//Offset count
							curr.Count--;

							//Offset slice span
							curr.TotalSpan -= spanoffset;

							curr = curr.Parent;
						}

						//Done
						return;
					}
					else if (c > 0)
					{
						if (curr.Right == null)
						{
							//Found the place
							curr.Right = item;
							// Parent links are required by the rebalancing below and by every
							// successor walk.
							item.Parent = curr;
							curr = null;
						}
						else
						{
							curr = curr.Right;
						}
					}
					else
					{
						if (curr.Left == null)
						{
							//Found the place
							curr.Left = item;
							item.Parent = curr;
							curr = null;
						}
						else
						{
							curr = curr.Left;
						}
					}
				}
			}

			//Recolor nodes/balance tree
			Node<T> node = item;
			// Fixes red-red violations going upward; a red parent cannot be the black root, so the
			// grandparent exists. A red uncle is handled by recolouring and moving the check up
			// two levels. Otherwise one or two rotations leave a black parent and end the loop.
			while (node != RootNode && node.Parent.Color == NodeColor.Red)
			{
				if (node.Parent == node.Parent.Parent.Left)
				{
					Node<T> uncle = node.Parent.Parent.Right;
					if (uncle != null && uncle.Color == NodeColor.Red)
					{
						node.Parent.Color = NodeColor.Black;
						uncle.Color = NodeColor.Black;
						node.Parent.Parent.Color = NodeColor.Red;
						node = node.Parent.Parent;
					}
					else
					{
						// An inner child is first rotated into an outer position, so that the
						// single rotation at the grandparent applies.
						if (node == node.Parent.Right)
						{
							node = node.Parent;
							RotateLeft(node);
						}
						node.Parent.Color = NodeColor.Black;
						node.Parent.Parent.Color = NodeColor.Red;
						RotateRight(node.Parent.Parent);
					}
				}
				else
				{
					Node<T> uncle = node.Parent.Parent.Left;
					if (uncle != null && uncle.Color == NodeColor.Red)
					{
						node.Parent.Color = NodeColor.Black;
						uncle.Color = NodeColor.Black;
						node.Parent.Parent.Color = NodeColor.Red;
						node = node.Parent.Parent;
					}
					else
					{
						if (node == node.Parent.Left)
						{
							node = node.Parent;
							RotateRight(node);
						}
						node.Parent.Color = NodeColor.Black;
						node.Parent.Parent.Color = NodeColor.Red;
						RotateLeft(node.Parent.Parent);
					}
				}
			}
			// The root is recoloured black at the end, which covers both the first item and
			// recolouring that reached the root.
			RootNode.Color = NodeColor.Black;
		}

		/// <summary>
		/// Adds a collection of items to the collection, using the ItemComparer comparer to arrange them in the correct place relative to existing items.
		/// </summary>
		public void AddRange(IEnumerable<T> collection)
		{
			// Items are added one at a time, so a later item that compares equal to an earlier one
			// replaces it.
			foreach (T item in collection)
			{
				Add(item);
			}
		}

		/// <summary>
		/// Removes an item from the collection, using the ItemComparer comparer to locate the matching item.
		/// </summary>
		public bool Remove(T value)
		{
			// Search for value: it is stored in n, and its parent in p
			Node<T> n = RootNode;

			// Finds the node comparing equal to value; if there is none, false is returned and the
			// tree is unchanged.
			while (n != null)
			{
				int c = ItemComparer.Compare(value, n.Item);
				if (c == 0)
				{
					break;
				}
				else if (c < 0)
				{
					n = n.Left;
				}
				else
				{
					n = n.Right;
				}
			}
			if (n == null)
			{
				// Value not found, do nothing
				return false;
			}

			// Removing the sole item empties the tree through Clear, so the code below always has
			// a parent or a child to work with.
			if (n == RootNode && RootNode.Count == 1)
			{
				Clear();
				return true;
			}

			// if value has a right child and a left child then its predecessor
			// has no right child. Copy the predecessor's value into n, and delete
			// the predecessor.

			if (n.Left != null && n.Right != null)
			{
				Node<T> s = n.Left;
				while (s.Right != null)
				{
					s = s.Right;
				}
				n.Item = s.Item;
				n = s;
			}

			//Update totalspan
			n.TotalSpan = NodeSpan(n.Left) + NodeSpan(n.Right);

			//Update counts
			--n.Count;
			// n's TotalSpan was set to just its children's spans, so its parent, recomputed first,
			// already counts only the subtree that will take n's place. Each higher ancestor is
			// then rebuilt from its own item's Span and its children. When the item was copied
			// from a predecessor, the node that received it lies on this path and picks up its new
			// span.
			for (Node<T> node = n.Parent; node != null; node = node.Parent)
			{
				--node.Count;
				node.TotalSpan = node.Item.Span + NodeSpan(node.Left) + NodeSpan(node.Right);
			}

			//n has at most one non-null child. The double nesting is due to Rule 2.
			Node<T> p = n.Parent;
			Node<T> child = (n.Left == null) ? n.Right : n.Left; //may be null
			Node<T> sibling = null;
			if (n.Parent != null)
			{
				// sibling and p are captured before n is unlinked; the balancing loop works from
				// them because n itself leaves the tree.
				sibling = (n.Parent.Left == n) ? n.Parent.Right : n.Parent.Left;
			}
			if (n.Color == NodeColor.Red)
			{
				// if n is red, it doesn't have any children by Rule 2 (parent of b must be black per Rule 4)
				if (n.Parent != null && n.Parent.Left == n)
				{
					n.Parent.Left = null;
				}
				else if (n.Parent != null && n.Parent.Right == n)
				{
					n.Parent.Right = null;
				}
				// Counts and spans were already adjusted above, so unlinking the red leaf
				// completes the removal.
				return true;
			}

			//n and child must be black
			if (child != null && child.Color == NodeColor.Red)
			{
				// Move child in n's position, set color black
				if (n.Parent != null && n.Parent.Left == n)
				{
					n.Parent.Left = child;
					child.Parent = n.Parent;
				}
				else if (n.Parent != null && n.Parent.Right == n)
				{
					n.Parent.Right = child;
					child.Parent = n.Parent;
				}
				else
				{
					//n is the root?
					RootNode = child;
					child.Parent = null;
				}
				// Turning the red child black restores the black height lost along with n.
				child.Color = NodeColor.Black;
				return true;
			}

			//Replace n
			bool pleft = false;
			// pleft records which side of p lost a black node, which decides the rotations below;
			// a null child leaves an empty link.
			if (n.Parent != null && n.Parent.Left == n)
			{
				pleft = true;
				n.Parent.Left = child;
			}
			else if (n.Parent != null && n.Parent.Right == n)
			{
				pleft = false;
				n.Parent.Right = child;
			}

			//Balance the tree
			while (true)
			{
				if (p == null)
				{
					//tree is now balanced
					return true;
				}

				// Red sibling: after recolouring and rotating p toward the short side, n's new
				// sibling is black and p is red, so the cases below apply.
				if (sibling.Color == NodeColor.Red)
				{
					// Case 1: the sibling s is red
					p.Color = NodeColor.Red;
					sibling.Color = NodeColor.Black;
					if (pleft)
					{
						RotateLeft(p);
						sibling = p.Right;
					}
					else
					{
						RotateRight(p);
						sibling = p.Left;
					}
				}
				// Black p, sibling and nephews: making the sibling red evens both sides but
				// shortens p's whole subtree. The deficit therefore moves up to p and the loop
				// repeats there.
				if (p.Color == NodeColor.Black && sibling.Color == NodeColor.Black)
				{
					if ((sibling.Right == null || sibling.Right.Color == NodeColor.Black) &&
						(sibling.Left == null || sibling.Left.Color == NodeColor.Black))
					{
						sibling.Color = NodeColor.Red;
						// recurse: push p's black-height up 1 level
						n = p;
						p = n.Parent;
						if (n.Parent != null)
						{
							//swap sibling
							sibling = (p.Left == n) ? p.Right : p.Left;
							pleft = (p.Left == n);
							continue;	//continue loop, going up the tree
						}
						else
						{
							//If p was null, n was the root.  Tree is balanced.
							return true;
						}
					}
				}
				// This can only be reached with a red p. Swapping the colours of p and sibling
				// adds the missing black on n's side without changing the sibling's side.
				if (sibling.Color == NodeColor.Black &&
					(sibling.Left == null || sibling.Left.Color == NodeColor.Black) &&
						(sibling.Right == null || sibling.Right.Color == NodeColor.Black))
				{
					// Case 2: the sibling s and s's children are black, and p is red
					p.Color = NodeColor.Black;
					sibling.Color = NodeColor.Red;
					return true;
				}
				// Case 3: the sibling s is black, s's left child is red, and s's right child is black
				if ((sibling.Color == NodeColor.Black) &&
						sibling.Left != null && sibling.Left.Color == NodeColor.Red &&
						(sibling.Right == null || sibling.Right.Color == NodeColor.Black) &&
						pleft)
				{
					// Near nephew red and far nephew black, with n on the left: rotating the
					// sibling right makes the red nephew the new black sibling with a red far
					// child, ready for the final rotation.
					Node<T> slchild = sibling.Left;
					RotateRight(sibling);
					sibling.Color = NodeColor.Red;
					slchild.Color = NodeColor.Black;

					//Update sibling
					sibling = slchild;
				}
				// Case 4: the sibling s is black, s's right child is red, and s's left child is black
				if ((sibling.Color == NodeColor.Black) &&
						sibling.Right != null && sibling.Right.Color == NodeColor.Red &&
						(sibling.Left == null || sibling.Left.Color == NodeColor.Black))
				{
					// Mirror for n on the right: here the near nephew is the sibling's right
					// child, so the sibling is rotated left.
					if (!pleft)
					{
						Node<T> sright = sibling.Right;
						RotateLeft(sibling);
						sibling.Color = NodeColor.Red;
						sright.Color = NodeColor.Black;

						//Update sibling
						sibling = sright;
					}
				}
				// Case 5: the sibling s is black and s's left child right child is red
				if ((sibling.Color == NodeColor.Black) &&
						sibling.Right != null && sibling.Right.Color == NodeColor.Red &&
						pleft)
				{
					// Move s's right child in s's position - rotate s up and make it black
					RotateLeft(p);
					// p and n's sibling change places, swap their colors
					NodeColor origColor = p.Color;
					p.Color = sibling.Color;
					sibling.Color = origColor;
					// s's right must be red (L/L/B case) change it to black
					sibling.Right.Color = NodeColor.Black;
					// One rotation at p, the colour swap and the far nephew turned black add a
					// black node above n's side. The other side's black height is unchanged, so
					// balancing is complete.
					return true;
				}
				// Mirror of the final case for n on the right: the far nephew is the sibling's
				// left child, and p rotates right.
				if ((sibling.Color == NodeColor.Black) &&
						(sibling.Left != null && sibling.Left.Color == NodeColor.Red) &&
						!pleft)
				{
					RotateRight(p);
					// p and n's sibling change places, swap their colors
					NodeColor origColor = p.Color;
					p.Color = sibling.Color;
					sibling.Color = origColor;
					// s's left must be red (R/R/B case) change it to black
					sibling.Left.Color = NodeColor.Black;
					return true;
				}
			}
		}

		/// <summary>
		/// Indicates whether an item exists in the collection, using the ItemComparer comparer to locate the matching item.
		/// </summary>
		public bool Contains(T value)
		{
			// Same descent as IndexOf without position tracking; a null value or an empty tree
			// gives false.
			if (value == null || RootNode == null)
			{
				return false;
			}

			Node<T> curr = RootNode;
			while (curr != null)
			{
				int c = ItemComparer.Compare(value, curr.Item);
				if (c == 0)
				{
					return true;
				}
				else if (c < 0)
				{
					curr = curr.Left;
				}
				else
				{
					curr = curr.Right;
				}
			}
			return false;
		}

		public void CopyTo(T[] array, int arrayIndex)
		{
			if (array == null)
			{
				throw new ArgumentNullException();
			}
			if (arrayIndex < 0)
			{
				throw new ArgumentException("Array index is less than 0.");
			}
			// All bounds are checked before anything is written, so a failing call leaves the
			// array untouched.
			if (arrayIndex + Count > array.Length)
			{
				throw new ArgumentException("The number of elements in the collection is greater than the space available in the destination array from the arrayIndex.");
			}

			// Each element is fetched through the indexer, one descent per position, and written
			// in sorted order from arrayIndex onward.
			for (int ndx = 0; ndx < Count; ndx++)
			{
				array[ndx + arrayIndex] = this[ndx];
			}
		}

		public IEnumerator<T> GetEnumerator()
		{
			if (RootNode == null)
			{
				yield break;
			}

			// In-order walk through Parent links that starts from the leftmost node and uses the
			// same successor rule as GetRange, so no stack is kept.
			Node<T> curr = RootNode;
			while (curr.Left != null)
			{
				curr = curr.Left;
			}

			yield return curr.Item;
			while (curr != null)
			{
				if (curr.Right != null)
				{
					curr = curr.Right;
					while (curr.Left != null)
					{
						curr = curr.Left;
					}
					yield return curr.Item;
				}
				else if (curr.Parent != null && curr == curr.Parent.Left)
				{
					curr = curr.Parent;
					yield return curr.Item;
				}
				else
				{
					while (curr.Parent != null && curr == curr.Parent.Right)
					{
						curr = curr.Parent;
					}
					if (curr.Parent != null && curr == curr.Parent.Left)
					{
						curr = curr.Parent;
						yield return curr.Item;
					}
					else
					{
						curr = null;
					}
				}
			}
		}

		IEnumerator IEnumerable.GetEnumerator()
		{
			return GetEnumerator();
		}

		#endregion

		#endregion

		#region ISpannable interface

		public int TotalSpan
		{
			get
			{
				// The root's cached TotalSpan is the sum of every item's Span; an empty tree
				// reports 0.
				Node<T> root = RootNode;
				if (root == null)
				{
					return 0;
				}

				return root.TotalSpan;
			}
		}

		#region Span Indexing

		/// <summary>
		/// Returns the span offsets of the item equal to value, where start is the sum of the spans
		/// of all earlier items and end is start plus the item's Span. Returns
		/// Range&lt;int&gt;.Empty if the item is absent. Example: items A, B, C with spans 2, 3, 4
		/// and B at the root give C the range 5..9, because stepping right from B adds B's
		/// TotalSpan 9 minus C's 4.
		/// </summary>
		public Range<int> GetSpanRange(T value)
		{
			Node<T> curr = RootNode;
			int accumndx = 0;
			while (curr != null)
			{
				int c = ItemComparer.Compare(value, curr.Item);
				if (c == 0)
				{
					int start = accumndx + NodeSpan<T>(curr.Left);
					// TotalSpan minus both child spans isolates this item's own Span.
					int end = start + curr.TotalSpan - NodeSpan<T>(curr.Left) - NodeSpan<T>(curr.Right);
					return new Range<int>(start, end);
				}
				else if (c < 0)
				{
					curr = curr.Left;
				}
				else
				{
					// Stepping right adds the left subtree's span plus this item's span, which
					// equals TotalSpan minus the right subtree's span.
					accumndx = accumndx + curr.TotalSpan - NodeSpan<T>(curr.Right);
					curr = curr.Right;
				}
			}
			return Range<int>.Empty;
		}

		public Range<int> GetSpanRange(T valuea, T valueb)
		{
			// The two items' ranges are combined through Range<int>.Expanded; an absent item
			// contributes Range<int>.Empty.
			Range<int> result = GetSpanRange(valuea);
			result = result.Expanded(GetSpanRange(valueb));
			return result;
		}

		/// <summary>
		/// Finds the item whose span interval contains the offset, steering as GetSpanRange does.
		/// With spans 2, 3, 4 for A, B, C, offsets 0-1 give A, 2-4 give B and 5-8 give C. Offsets
		/// below 0, or at or past TotalSpan, give default(T). An item with Span 0 has start equal
		/// to end, so it is never returned.
		/// </summary>
		public T GetItemAtSpan(int span)
		{
			Node<T> curr = RootNode;
			if (curr == null || span < 0 || span >= RootNode.TotalSpan)
			{
				return default(T);
			}

			int accumlength = 0;
			while (curr != null)
			{
				int start = accumlength + NodeSpan<T>(curr.Left);
				if (span < start)
				{
					curr = curr.Left;
				}
				else if (span >= start)
				{
					int end = start + curr.TotalSpan - NodeSpan<T>(curr.Left) - NodeSpan<T>(curr.Right);
					if (span < end)
					{
						return curr.Item;
					}
					else
					{
						accumlength = end;
						curr = curr.Right;
					}
				}
			}
			// Reached only when the descent runs out of nodes without finding an item that covers
			// the offset.
			throw new ArgumentException(string.Format("Span [{0}] is outside the range of the collection [{1}].", span, RootNode.TotalSpan));
		}

		/// <summary>
		/// Yields, in order, the item containing spanrng.Start and then each later item whose start
		/// offset is below spanrng.End. With A at 0..2, B at 2..5 and C at 5..9, the range 3..6
		/// yields B then C, and 3..4 yields only B.
		/// </summary>
		public IEnumerable<T> ItemsSpanning(Range<int> spanrng)
		{
			Node<T> curr = RootNode;
			//Normalize the range
			spanrng = spanrng.Normalized();
			if (spanrng.Start < 0)
			{
				//Constrain to 0
				spanrng = new Range<int>(0, Math.Max(0, spanrng.End));
			}

			if (curr == null || spanrng.IsEmpty)
			{
				yield break;
			}

			//Stack of nodes with low span index
			Stack<Tuple<Node<T>, int>> nodestack = new Stack<Tuple<Node<T>, int>>();

			// spancounter is the span offset where curr's subtree begins. Each stacked tuple saves
			// that offset together with a node the descent passed on its left side, so the walk
			// can resume at that node later.
			int spancounter = 0;
			int nstart = 0;
			// Descends to the item containing spanrng.Start. If Start is at or beyond TotalSpan,
			// the descent ends at null and nothing is yielded.
			while (curr != null)
			{
				nstart = spancounter + NodeSpan<T>(curr.Left);
				if (spanrng.Start < nstart)
				{
					//Item straddles range, but does not begin within the range
					nodestack.Push(new Tuple<Node<T>, int>(curr, spancounter));
					curr = curr.Left;
					continue;
				}
				else if (spanrng.Start >= nstart)
				{
					int nend = nstart + curr.TotalSpan - NodeSpan<T>(curr.Left) - NodeSpan<T>(curr.Right);
					if (spanrng.Start < nend)
					{
						//The item begins in the range
						yield return curr.Item;
						// When the range reaches the end of this item, later items may also
						// overlap, so the walk switches to successor stepping. If End equals nend,
						// the next item fails the start test below and stops the walk.
						if (spanrng.End >= nend)
						{
							break;
						}
						//The range ends within this item, so there is nothing left to do.
						else
						{
							yield break;
						}
					}
					// Start lies beyond this item, and the right subtree begins at this item's end
					// offset.
					spancounter = nend;
					curr = curr.Right;
					continue;
				}
			}


			// Successor step: move past the current item's end and take the leftmost node of its
			// right subtree, stacking that spine with the shared starting offset. If there is no
			// right subtree, resume at the nearest stacked node with its saved offset.
			while (curr != null)
			{
				int nstart2 = spancounter + NodeSpan<T>(curr.Left);
				int nend2 = spancounter + curr.TotalSpan - NodeSpan<T>(curr.Right);
				spancounter = nend2;
				curr = curr.Right;
				while (curr != null && curr.Left != null)
				{
					nodestack.Push(new Tuple<Node<T>, int>(curr, spancounter));
					curr = curr.Left;
				}
				if (curr == null)
				{
					if (nodestack.Count > 0)
					{
						var tup = nodestack.Pop();
						curr = tup.Item1;
						spancounter = tup.Item2;
					}
				}

				if (curr != null)
				{
					int nstartn = spancounter + NodeSpan<T>(curr.Left);
					int nendn = spancounter + curr.TotalSpan - NodeSpan<T>(curr.Right);
					// End is exclusive: an item is emitted only if it begins before spanrng.End,
					// and the first item that does not ends the walk.
					if (nstartn < spanrng.End)
					{
						yield return curr.Item;
					}
					else
					{
						yield break;
					}
				}
			}
		}
		#endregion

		#endregion

		#region Tests and Validation

		/// <summary>
		/// Logs a header line, then each node through Node.ToString in pre-order. An empty tree
		/// logs &lt;empty&gt;, and DumpNode(null) adds nothing.
		/// </summary>
		public void DumpToTrace()
		{
			Tracing.InfoTrace("TreeSetSNP().DumpToTrace() : ");
			if (RootNode == null)
			{
				Tracing.InfoTrace("<empty>");
			}
			DumpNode(RootNode);
		}

		private void DumpNode(Node<T> n)
		{
			if (n != null)
			{
				string left = (n.Left != null) ? n.Left.ToString() : "*";
				string right = (n.Right != null) ? n.Right.ToString() : "*";

				Tracing.InfoTrace("{0,8}   -   {1,8}   -   {2,8}", n, left, right);

				if (n.Left != null)
				{
					DumpNode(n.Left);
				}
				if (n.Right != null)
				{
					DumpNode(n.Right);
				}
			}
		}

		public bool ValidateTree()
		{
			// Returns only the validity flag from the recursive check.
			return ValidateTree(RootNode).Item1;
		}

		/// <summary>
		/// Recursively checks that each node's colour is Black or Red and that no red node has a
		/// red child. Any failure is traced and propagates false up to the public overload.
		/// </summary>
		private Tuple<bool, int> ValidateTree(Node<T> node)
		{
			//Check if black nodes balanced across the tree
			if (node == null)
			{
				return new Tuple<bool, int>(true, 0);
			}

			//Check if node is valid
			if (node.Color != NodeColor.Black && node.Color != NodeColor.Red)
			{
				Tracing.ErrorTrace("TreeSetSNP.ValidateTree(), Invalid node color: {0}", node);
				return new Tuple<bool, int>(false, 0);
			}
			//Check if current node is red, check if children are black 
			if (node.Color == NodeColor.Red)
			{
				if ((node.Left != null && node.Left.Color == NodeColor.Red) ||
					(node.Right != null && node.Right.Color == NodeColor.Red))
				{
					Tracing.ErrorTrace("TreeSetSNP.ValidateTree(), Red node has red child: {0}", node);
					return new Tuple<bool, int>(false, 0);
				}
			}

			Tuple<bool, int> rightvalidate = ValidateTree(node.Right);
			Tuple<bool, int> leftvalidate = ValidateTree(node.Left);

			if (rightvalidate.Item1 == false || leftvalidate.Item1 == false)
			{
				return new Tuple<bool, int>(false, rightvalidate.Item2 + leftvalidate.Item2);
			}

			if (rightvalidate.Item2 != leftvalidate.Item2)
			{
				Tracing.ErrorTrace("TreeSetSNP.ValidateTree(), Children black node counts are imbalanaced: {0}, LeftNc: {1}, RightNc: {2}", 
					node, rightvalidate.Item2, leftvalidate.Item2);
				return new Tuple<bool, int>(false, 0);
			}
			return new Tuple<bool, int>(true, rightvalidate.Item2 + leftvalidate.Item2);
		}

		#endregion

		#region Inner Classes

		/// <summary>
		/// Tree node holding one item plus cached aggregates. Count is the number of items in its
		/// subtree including itself, TotalSpan is the sum of their Span values, and Parent is null
		/// on the root.
		/// </summary>
		internal sealed class Node<TNode>
		{
			#region Properties

			public NodeColor Color;
			public TNode Item { get; set; }
			public Node<TNode> Left;
			public Node<TNode> Right;
			public Node<TNode> Parent;
			/// <summary>
			/// Starts at 1 for the node itself; Add increments it on every ancestor along the
			/// insertion path.
			/// </summary>
			public int Count = 1;
			public int TotalSpan;

			#endregion

			#region Constructor

			public Node(TNode item)
			{
				// New nodes start red, so inserting them does not change any black height.
				Color = NodeColor.Red;
				Item = item;
			}

			#endregion

			#region Methods

			public override string ToString()
			{
				return string.Format("({0},{1},{2},{3})", Item, ConfigUtil.GetEnumValueDescription(Color, null), Count, TotalSpan);
			}
			#endregion
		}

		/// <summary>
		/// Black is 0, so default(NodeColor) is Black; the Description letters match those
		/// PrintNode writes.
		/// </summary>
		internal enum NodeColor
		{
			[Description("B")]
			Black = 0,
			[Description("R")]
			Red = 1,
		}
		#endregion
	}
}
