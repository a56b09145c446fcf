using System;
using System.Collections;
using System.Globalization;

namespace DALLEDEX.T4Chart.MarketProfile.Collections
{
	/// <summary>
	/// A sorted set of tree items kept in a red-black tree. Every node keeps the count and
	/// the total height of its subtree. This data structure contains no duplicate items.
	/// </summary>
	internal sealed class TreeSet : ICollection
	{
		internal enum NodeColor
		{
			Black, Red
		}


		internal sealed class Node
		{
			internal NodeColor        Color;
			internal Node             Left;
			internal Node             Right;
			internal Node             Parent;
			/// <summary>
			/// Count and TotalHeight cover this node and its whole subtree; every rotation, insert
			/// and delete must keep them in step.
			/// </summary>
			internal int              Count;
			internal int              TotalHeight;
			private  ITreeItem        mItem;

			public Node(ITreeItem item)
			{
				// New nodes start red with Count 1 and TotalHeight equal to their own item height.
				// Callers adjust the ancestors.
				Color = NodeColor.Red;
				Left = null;
				Right = null;
				Parent = null;
				Count = 1;
				mItem = item;
				TotalHeight = item.ItemHeight;
			}

			internal ITreeItem Item
			{
				get
				{
					return mItem;
				}
				set
				{
					mItem = value;
				}
			}

			/// <summary>
			/// Returns a string representation of the Item
			/// </summary>
			/// <returns>A string representation of the Item</returns>
			public override string ToString()
			{
				return String.Format("[{1}] {0}", mItem.ToString(), Color == NodeColor.Red ? "R" : "B");
			}
		}




		internal sealed class TreeSetEnumerator : IEnumerator
		{
			// The root of the red-black tree
			Node RootNode = null;
			// Stack containing the last path down
			Stack stack = new Stack();

			/// <summary>
			/// The initial null push is a sentinel. MoveNext must be called once before the first
			/// item, which pops the sentinel and lands on the leftmost node.
			/// </summary>
			internal TreeSetEnumerator(Node rootnode)
			{
				RootNode = rootnode;
				if(RootNode == null) return;

				stack.Push(RootNode);
				Node node = RootNode;
				while(node.Left != null)
				{
					node = node.Left;
					stack.Push(node);
				}
				stack.Push(node.Left); // Push the left node also
			}

			public bool HasMoreElements()
			{
				return stack.Count > 0;
			}

			public object Current
			{
				get
				{
					return ((Node)stack.Peek()).Item;
				}
			}

			public bool MoveNext()
			{
				// Termination condition. All elements have returned
				if(stack.Count == 0)
				   return false;

				// We have only returned the root, and there are no
				// more elements
				if((Node)stack.Peek() == null)
				   stack.Pop();
			   else if(((Node)stack.Peek()).Right != null)
				{
				   stack.Push(((Node)stack.Peek()).Right);
				   while(((Node)stack.Peek()).Left != null)
					  stack.Push(((Node)stack.Peek()).Left);
				}
			   else
				{
				   // Keep popping and comparing if we are element on each node
				   // i.e the right element of the top is the node just returned
				   for(Node child = (Node)stack.Pop(); stack.Count > 0 && child == ((Node)stack.Peek()).Right;
					   child = (Node)stack.Pop());
				}

				if(stack.Count == 0) return false;
				else return true;
			}

			public void Reset()
			{
				stack.Clear();
				if(RootNode == null) return;

				stack.Push(RootNode);
				Node node = RootNode;
				while(node.Left != null)
				{
					node = node.Left;
					stack.Push(node);
				}
				stack.Push(node.Left); // Push the left node also
			}
		} // class Enumerator


		public enum OnDuplicate
		{
			Error,
			Replace,
			Ignore
		}

		/// <summary>
		/// Used for every lookup. Items comparing equal count as duplicates, even when they are
		/// different objects.
		/// </summary>
		private IComparer mItemComparer;
		private Node RootNode = null;
		private OnDuplicate mDuplicateHandling = OnDuplicate.Error;


		private System.Collections.Hashtable visited = new System.Collections.Hashtable();

		/// <summary>
		/// Basic constructor
		/// </summary>
		public TreeSet()
		{
			// The default comparer orders items using culture-sensitive comparison for strings,
			// under the current culture.
			mItemComparer = new Comparer(CultureInfo.CurrentCulture);
			RootNode = null;
		}

		/// <summary>
		/// TreeSet constructor with a custom comparer
		/// </summary>
		/// <param name="itemcomparer">IComparer to use to compare two elements in the set</param>
		public TreeSet(IComparer itemcomparer)
		{
			mItemComparer = itemcomparer;
			RootNode = null;
		}

		/// <summary>
		/// Gets or sets the behavior when attempting to insert a duplicate item.
		/// Item Replacement is done by removing the old item and inserting the new item.
		/// </summary>
		public OnDuplicate DuplicateHandling
		{
			get
			{
				return mDuplicateHandling;
			}
			set
			{
				mDuplicateHandling = value;
			}
		}

		/// <summary>
		/// Determines if the TreeSet is empty
		/// </summary>
		/// <returns>true if the TreeSet is empty</returns>
		public bool IsEmpty()
		{
			return (RootNode == null);
		}

		// Custom methods and accessors

		/// <summary>
		/// Clears the set of all values.
		/// </summary>
		public void Clear()
		{
			// Detaching the root drops all nodes at once; Count and Height then read as zero.
			RootNode = null;
   		}


		/// <summary>
		/// The current IComparer that determines how to sort values in the TreeSet
		/// </summary>
		public System.Collections.IComparer ItemComparer
		{
			get
			{
				return mItemComparer;
			}
		}

		/// <summary>
		/// The height (in pixels) from the top of the TreeSet to the item, i.e. the sum of
		/// the heights of all items preceding it.
		/// </summary>
		/// <param name="item">The item to get the height to.</param>
		/// <returns>Returns the height where the first pixel of the item is, or zero if
		/// either the item is null or not in the TreeSet.</returns>
		public int GetHeightToItem(object item)
		{
			if (item == null || RootNode == null)
			   return 0;

		   // Start at the root
		   Node node = RootNode;
		   // We will accumlulate the result in height
		   int height = 0;

		   // Loop in the tree
		   while (node != null)
		   {
			   // Check if the current is the one we are looking for, in which case return
			   // the accumulated result
			   if (CompareItems(item, node.Item) == 0)
			   break;
		   else if (CompareItems(item, node.Item) < 0)
			{
			   // If the item we are looking for is smaller, got to the left
			   node = node.Left;
			}
		   else
			{
			   // if it is larger, got to the right
			   height += node.Item.ItemHeight + (node.Left != null ? node.Left.TotalHeight : 0);
			   node = node.Right;
			}
		   }

		   // Item not found. Return zero.
		   if(node == null) return 0;

		   // And add the cumulated height of the node
		   return height + (node.Left != null ? node.Left.TotalHeight : 0);
		}

		/// <summary>
		/// This call will return a number of items in the TreeSet that are within the height
		/// given in height starting at the item found at the vertical position given in pixels
		/// in offset. The offset will be changed to the y-index of the first pixel in the
		/// first item in the return values. The first item will however maybe not in the range,
		/// i.e. the item occupies space both from above the given offset and below the offset.
		/// The returned range will contain all items within the given height, i.e. there is no
		/// guarantee that the first and the last item will be whole. An item that is represented
		/// with zero height will also never be fetched.
		/// </summary>
		/// <param name="offset">The pixel height to the first item</param>
		/// <param name="height">The height of the requested set in pixels</param>
		/// <returns></returns>
		public object [] GetDisplayRange(ref int offset, int height)
		{
			if (RootNode == null || height < 0)
			   return new object[0];

		   // Will contain the path to the first item
		   Stack PathStack = new Stack();
		   // Iterator of the three
		   Node node = RootNode;
		   int ycord = 0;

		   // Loop to find the first item to display by going down the tree
		   Node FirstNode = null;
		   while (node != null)
		   {
			   // Same pixel test as GetIndexAtHeight. Zero-height items have top == bottom and can
			   // never be matched.
			   int top = ycord + (node.Left != null ? node.Left.TotalHeight : 0);
			   int bottom = top + node.Item.ItemHeight;
			   if(offset >= top && offset < bottom) {ycord = top; FirstNode = node; break;}
		   else if(offset < top)
			{
			   // If the offset is not found go to the left. Also remember the path up
			   PathStack.Push(node);
			   node = node.Left;
			}
		   else
			{
			   // If the offset is larger, go right.
			   PathStack.Push(node);
			   ycord += node.Item.ItemHeight + (node.Left != null ? node.Left.TotalHeight : 0);
			   node = node.Right;
			}
	   	}
		// No item found. Display the last element. This will typically happen if an item has been
		// deleted above the view.
		if(FirstNode == null)
		   {
			// An offset past the end falls back to the last node on the search path. ycord is set
			// to the first pixel of that node, so height2 is negative (ycord - offset) and extra
			// rows are collected to fill the window.
			if(PathStack.Count > 0) {FirstNode = (Node)(PathStack.Pop()); ycord = GetHeightToItem(FirstNode.Item);}
			else return new object[0];
		   }

		// Now enumerate the tree until a height of at least height has been reached
		ArrayList arr = new ArrayList();

		// Setup the initial stats of the loop
		node = FirstNode;
		// height2 starts as the negative part of the first item above the offset. Example: ycord
		// 40, offset 45 gives -5, so 5 extra pixels are needed before the window is filled.
		int height2 = (ycord - offset); // First calculate the height of the first item

		// Update the parameter according to the ycord of the first pixel
		offset = ycord;

		   // Termination condition. This stops when the accumulated height of the items
		   // reaches the requested height, or when there are no more items.
		   while(height2 < height && node != null)
		   {
		   // Now accumulate the result in height
		   height2 += node.Item.ItemHeight;
		   // Do not return items with zero height
		   if(node.Item.ItemHeight > 0) arr.Add(node.Item);

		   // This is the node iteration
		   if(node.Right != null)
		   {
			   // Go down the right side of the tree
			   PathStack.Push(node);
			   node = node.Right;
			   while(node.Left != null)
				   {
				   // then as far down as we can go to the left (i.e. smaller items)
				   PathStack.Push(node);
				   node = node.Left;
				   }
		   }
		   else
		   {
			   // If no right links, got back up. I.e. ascend as far in the tree, but keep the path
			   for(;PathStack.Count > 0 &&
				      node == ((Node)PathStack.Peek()).Right; node = (Node)(PathStack.Pop()));
			   if(PathStack.Count > 0) // Go to the parent node
				  node = (Node)(PathStack.Pop());
			   else // Or stop if we are at the top
				  node = null;
		   }

		   }
		return (object[])(arr.ToArray(typeof(object)));
		}



		/// <summary>
		/// Returns the first item in the TreeSet
		/// </summary>
		/// <returns>The first item</returns>
		public object GetFirstItem()
		{
			if(RootNode == null) return null;

			Node node = RootNode;
			while(node.Left != null)
		       node = node.Left;

			return node.Item;
		}

		/// <summary>
		/// Returns the last item in the TreeSet
		/// </summary>
		/// <returns>The last item</returns>
		public object GetLastItem()
		{
			if(RootNode == null) return null;

			Node node = RootNode;
			while(node.Right != null)
		       node = node.Right;

			return node.Item;
		}

		/// <summary>
		/// Returns an array of pointers to all items in the TreeSet between two
		/// values. The two items may be listed in any order, and may each contain both
		/// null or one value contained in this TreeSet.
		/// </summary>
		/// <param name="item1">First item</param>
		/// <param name="item2">Second item</param>
		/// <returns>A list of items </returns>
		public object[] GetItemsBetween(object item1, object item2)
		{
			// With a null or missing endpoint, only the endpoint that is present is returned, not
			// a range.
			if(item1 == null && item2 == null) return new object[0];
			else if(item1 == null && item2 != null) return Contains(item2) ? new[]{item2} : new object[0];
			else if(item1 != null && item2 == null) return Contains(item1) ? new[]{item1} : new object[0];
			else if(!Contains(item1) && !Contains(item2)) return new object[0];
			else if(!Contains(item1) && Contains(item2)) return new[]{item2};
			else if(Contains(item1) && !Contains(item2)) return new[]{item1};

			int res = CompareItems(item1, item2);
			if(res == 0) return new[]{item1};

			object start  = res > 0 ? item2 : item1;
			object end =  res > 0 ? item1 : item2;

		   // Will contain the path to the first item
		   Node node = RootNode;
		   // Stack containing the last path down
		   Stack stack = new Stack();

		   // Get the first node and the path
		   while (node != null)
		   {
			   // Only nodes where the walk turns left are pushed. These are the ancestors still to
			   // be emitted after the current subtree, which is what the successor step pops.
			   int comp = CompareItems(start, node.Item);
			   if(comp == 0)
				  break;
			   else if(comp < 0)
			   {
				  stack.Push(node);
				  node = node.Left;
			   }
			   else
				  node = node.Right;
		   }

		   // Now add all items untill we find it
		   ArrayList arr = new ArrayList();
		   while (node != null)
		   {
			   // Add the new item
			   arr.Add(node.Item);

			   // Stop if we have found the end
			   int comp = CompareItems(end, node.Item);
			   if(comp == 0)
				  break;

			   // Otherwise get next item
			   if(node.Right == null)
				  node = (Node)(stack.Pop());
			   else
			   {
				  node = node.Right;
				  while(node.Left != null)
				   {
					  stack.Push(node);
					  node = node.Left;
				   }
			   }
		   }

		   return (object [])(arr.ToArray(typeof(object)));
		}




		/// <summary>
		/// Returns the item succeeding an item.
		/// </summary>
		/// <param name="item">The item to get the item after</param>
		/// <returns>The succeeding item, or null if no succeeding item is found</returns>
		public object GetNextDisplayItem(object item)
		{
			return GetNextItem(item, true);
		}

		/// <summary>
		/// Returns the item preceding an item.
		/// </summary>
		/// <param name="item">The item to get the item before</param>
		/// <returns>The preceding item, or null if no preceding item is found</returns>
		public object GetPreviousDisplayItem(object item)
		{
			return GetPreviousItem(item, true);
		}

		/// <summary>
		/// All items in the TreeSet Collection copied into an array.
		/// </summary>
		/// <returns>An array of items in the TreeSet collection.</returns>
		public object[] ToArray()
		{
			ArrayList list = new ArrayList(this.Count);
			foreach(object item in this)
			   list.Add(item);

			return list.ToArray();
		}

		/// <summary>
		/// Returns a string representation of the TreeSet.
		/// </summary>
		/// <returns>A string representation of the TreeSet.</returns>
		public override string ToString()
		{
			// If the set is empty, return a empty set string
			if(RootNode == null) return "<empty>";

			// Else recurse through the nodes in the tree and create a string
			// representation of the tree

			// First clear the set of all nodes processed, this ensures we can't
			// get stuck in a loop
			visited.Clear();

			// Then recurse the entire tree
			string str = PrintNode(RootNode);

			// And clear it again
			visited.Clear();

			// Return the string
			return str;
		}

		public string ToStringWithHeight()
		{
			// If the set is empty, return a empty set string
			if(RootNode == null) return "<empty>";

			// Else recurse through the nodes in the tree and create a string
			// representation of the tree

			// First clear the set of all nodes processed, this ensures we can't
			// get stuck in a loop
			visited.Clear();

			// Then recurse the entire tree
			string str = PrintNodeWithHeight(RootNode);

			// And clear it again
			visited.Clear();

			// Return the string
			return str;
		}

		/// <summary>
		/// This method will recursively search through the TreeSet and
		/// returns a string of the set as well as guard against
		/// crashing the method in order to prevent infinite loops.
		/// </summary>
		/// <param name="n">The current node processed</param>
		/// <returns>The string representation of the tree</returns>
		private string PrintNode(Node n)
		{
			// Check whether the node is already visited. If it is, the tree can't
			// be valid.
			if(visited.ContainsKey(n.Item.ItemId))
			   throw new ApplicationException("TreeSet is broken.");
			else
			   visited.Add(n.Item.ItemId, n.Item.ItemId);

			// Create a node string
			string node = n.Item.ToString();
			string color = n.Color == NodeColor.Black ? "B" : "R";

			// Create a left string
			string leftnode = n.Left != null ? n.Left.Item.ToString() : "*";
			string leftcolor = " ";

			// Create a right string
			string rightnode = n.Right != null ? n.Right.Item.ToString() : "*";
			string rightcolor = " ";

			// Create a parent string
			string parentnode = (n.Parent != null) ? n.Parent.Item.ToString() : "*";

			// Fill in the left and rights colors if set
			if(n.Left != null) leftcolor = n.Left.Color == NodeColor.Black ? "B" : "R";
			if(n.Right != null) rightcolor = n.Right.Color == NodeColor.Black ? "B" : "R";

			// Create the text
			string output = String.Format("{0,4}{1}   -   {2,4}{3}   -   {4,4}{5}   [ {6} ]\r\n",
						  node, color, leftnode, leftcolor, rightnode, rightcolor, parentnode);

			// Print the child nodes
			if(n.Left != null)
				output += PrintNode(n.Left);
			if(n.Right != null)
				output += PrintNode(n.Right);

			
			return output;
		}

		/// <summary>
		/// This method will recursively search through the TreeSet and
		/// returns a string of the set as well as guard against
		/// crashing the method in order to prevent infinite loops.
		/// Includes the total heights of the nodes.
		/// </summary>
		/// <param name="n">The current node processed</param>
		/// <returns>The string representation of the tree</returns>
		private string PrintNodeWithHeight(Node n)
		{
			// Check whether the node is already visited. If it is, the tree can't
			// be valid.
			if(visited.ContainsKey(n.Item.ItemId))
			   throw new ApplicationException("TreeSet is broken.");
			else
			   visited.Add(n.Item.ItemId, n.Item.ItemId);

			// Create a node string
			string node = n.Item.ToString();
			string color = n.Color == NodeColor.Black ? "B" : "R";
			string nodeheight = n.TotalHeight.ToString();

			// Create a left string
			string leftnode = n.Left != null ? n.Left.Item.ToString() : "*";
			string leftcolor = " ";
			string leftheight = n.Left != null ? n.Left.TotalHeight.ToString() : "";

			// Create a right string
			string rightnode = n.Right != null ? n.Right.Item.ToString() : "*";
			string rightcolor = " ";
			string rightheight = n.Right != null ? n.Right.TotalHeight.ToString() : "";

			// Create a parent string
			string parentnode = (n.Parent != null) ? n.Parent.Item.ToString() : "*";

			// Fill in the left and rights colors if set
			if(n.Left != null) leftcolor = n.Left.Color == NodeColor.Black ? "B" : "R";
			if(n.Right != null) rightcolor = n.Right.Color == NodeColor.Black ? "B" : "R";

			// Create the text
			string output = String.Format("{0,4}{1} ({7,5})  -   {2,4}{3} ({8,5})   -   {4,4}{5} ({9,5})   [ {6} ]\r\n",
						  node, color, leftnode, leftcolor, rightnode, rightcolor, parentnode, nodeheight, leftheight, rightheight);

			// Print the child nodes
			if(n.Left != null) output += PrintNodeWithHeight(n.Left);
			if(n.Right != null) output += PrintNodeWithHeight(n.Right);
			
			return output;
		}



		/// <summary>
		/// Returns the index of the item in the TreeSet that occupies the vertical position
		/// height (measured in pixels). The indices starts from 0 and the height from 0. In the
		/// example below, index 2 would be returned if height >= 2*W and height < 2*W+X.
		/// 
		/// W  WITEM      0
		/// W  WITEM      1
		/// X  XITEM      2
		/// Y  YITEM      3
		/// </summary>
		/// <param name="height">The height to return the TreeSet item at.</param>
		/// <returns></returns>
		public int GetIndexAtHeight(int height)
		{
			// A height equal to the total passes this guard but lies below the last item. No node
			// matches it, so it reaches the throw at the end.
			if(RootNode == null || height < 0 || height > RootNode.TotalHeight)
			   throw new ArgumentException("Height is out of range of the values in the collection.");

			Node node = RootNode;
			int totalheight = 0; // The height of all the larger elements up to the one we are looking
			// for
			int index = 0; // The index of the total number of elements we have gone through
			while (node != null)
		{
			// top is the first pixel of this node: the heights before the subtree plus its left
			// subtree. Example: entering with 10 and a left subtree of 30 gives top 40, so with an
			// item height of 5 this node owns 40..44.
			int top = totalheight + (node.Left != null ? node.Left.TotalHeight : 0);

			// Check if the current is the one we are looking for, in which case return
			// the accumulated result
			int bottom = top + node.Item.ItemHeight;
			if(height >= top && height < bottom)
			   {
			   return index + (node.Left != null ? node.Left.Count : 0);
			   }
		   else if(height < top)
			{
			   // If the item we are looking for is smaller, got to the left
			   node = node.Left;
			}
		   else
			{
			   // if it is larger, got to the right
			   totalheight += node.Item.ItemHeight + (node.Left != null ? node.Left.TotalHeight : 0);
			   // Going right skips the left subtree and this node, both in index and in height.
			   index += 1 + (node.Left != null ? node.Left.Count : 0);
			   node = node.Right;
			}
		   }

			throw new ArgumentException("Height is out of range of the values in the collection.");
		}

		/// <summary>
		/// Returns the item in the TreeSet that occupies the vertical position height. In
		/// the example below, item "XITEM" is returned if
		/// height >= 2*W and height < 2*W+X. This method will not return items
		/// of height zero.
		/// 
		/// W  WITEM      0
		/// W  WITEM      1
		/// X  XITEM      2
		/// Y  YITEM      3
		/// </summary>
		/// <param name="height">The height to return the TreeSet item at.</param>
		/// <returns></returns>
		public object GetItemAtHeight(int height)
		{
			// Out-of-range heights return null here, but a height equal to the total still falls
			// through to the throw.
			if(RootNode == null || height < 0 || height > RootNode.TotalHeight)
			   return null;

			Node node = RootNode;
			int totalheight = 0; // The height of all the larger elements up to the one we are looking
			// for
			while (node != null)
		{
			   int top = totalheight + (node.Left != null ? node.Left.TotalHeight : 0);

			   // Check if the current is the one we are looking for, in which case return
			   // the item
			   int bottom = top + node.Item.ItemHeight;
			   if(height >= top && height < bottom)
			   {
			   return node.Item;
			   }
		   else if(height < top)
			{
			   // If the item we are looking for is smaller, got to the left
			   node = node.Left;
			}
		   else
			{
			   // if it is larger, got to the right
			   totalheight += node.Item.ItemHeight + (node.Left != null ? node.Left.TotalHeight : 0);
			   node = node.Right;
			}
	   	}
		// Found no items to return
		throw new ArgumentException("Height is out of range of the values in the collection.");
		}

		/// <summary>
		/// Gets the total height of the collection of items
		/// </summary>
		public int Height
		{
			get
			{
			   if(RootNode == null)
				   return 0;
			   else
				   return RootNode.TotalHeight;
			}
		}

		/// <summary>
		/// Compares two items using the item comparer of the set.
		/// </summary>
		/// <param name="item1">The first item</param>
		/// <param name="item2">The second item</param>
		private int CompareItems(object item1, object item2)
		{
			return CompareItems(mItemComparer, item1, item2);
		}

		/// <summary>
		/// Compares two items using the given comparer. Returns zero if no comparer is given.
		/// </summary>
		/// <param name="comparer">The comparer to use</param>
		/// <param name="item1">The first item</param>
		/// <param name="item2">The second item</param>
		private int CompareItems(System.Collections.IComparer comparer, object item1, object item2)
		{
			int ret = 0;
			if(comparer != null)
			{
				ret = comparer.Compare(item1, item2);
				if(ret == 0)
				   return ret;
			}
			return ret;
		}

		/// <summary>
		/// This method will perform a single left rotation around the
		/// node parsed in as a parameter.
		/// </summary>
		/// <param name="node">The node to rotate around</param>
		private void RotateLeft(Node node)
		{
			Node child = node.Right;
			node.Right = child.Left;

			// Update count and totalheight which will otherwise not be updated as well when we don't
			// change the parent item.
			node.Count = node.Count - child.Count + (node.Right != null ? node.Right.Count : 0);
 			child.Count = child.Count +  node.Count - (child.Left != null ? child.Left.Count : 0);
			node.TotalHeight = node.TotalHeight - child.TotalHeight + (node.Right != null ? node.Right.TotalHeight : 0);
 			child.TotalHeight = child.TotalHeight + node.TotalHeight - (child.Left != null ? child.Left.TotalHeight : 0);

			if(child.Left != null) child.Left.Parent = node;
			if(child   != null)  child.Parent = node.Parent;

			if(node.Parent != null)
			{
				if(node == node.Parent.Left)
				   node.Parent.Left = child;
				else
				   node.Parent.Right = child;
			}
			else
				RootNode = child;

			child.Left = node;
			if(node != null) node.Parent = child;
		}

		/// <summary>
		/// This method performs a single right rotation around the
		/// node parsed in as a parameter.
		/// </summary>
		/// <param name="node">The node to work with</param>
		private void RotateRight(Node node)
		{
			Node child = node.Left;
			node.Left = child.Right;

			// Update count and totalheight
			node.Count = node.Count - child.Count + (node.Left != null ? node.Left.Count : 0);
			// Mirror of the left rotation: node gives up the left child subtree and takes the
			// child's old right subtree, and child ends up with node's former totals.
			child.Count = child.Count +  node.Count - (child.Right != null ? child.Right.Count : 0);

			// TotalHeight is updated with the same arithmetic as Count, using pixel heights
			// instead of item counts. Both must be computed before the links below are rewired,
			// because they read the pre-rotation sizes.
			node.TotalHeight = node.TotalHeight - child.TotalHeight + (node.Left != null ? node.Left.TotalHeight : 0);
			child.TotalHeight = child.TotalHeight + node.TotalHeight - (child.Right != null ? child.Right.TotalHeight : 0);

			if(child.Right != null) child.Right.Parent = node;
			if(child   != null)  child.Parent = node.Parent;

			if(node.Parent != null)
			{
				if(node == node.Parent.Right)
				   node.Parent.Right = child;
				else
				   node.Parent.Left = child;
			}
			else
				RootNode = child;

			child.Right = node;
			if(node != null) node.Parent = child;
		}

		/// <summary>
		/// Parent-link versions of predecessor and successor. They climb until the node is a right
		/// (or left) child.
		/// </summary>
		private object GetPreviousItem(Node node)
	{
		Node par = node;
		// Go to the parent or below the node
		if(par.Left != null) {
			par = par.Left; // Got to the child on the left node
			while(par.Right != null) par = par.Right; // Search the right most subtree of the left child

		} else {
			Node parent = par.Parent; // The current parent


			// Loop until we find a parent node for which it is a right child, or stop if we are at the root
			while(parent != null && parent.Right != par)
				{
					 par = parent;
				parent = par.Parent;
				}
			if(parent != null && parent.Right == par) par = parent;
			
			else par = null;
			// Return a null node
		}
		return par != null ? par.Item : null;
		}

		private object GetNextItem(Node node)
	{
		Node par = node;
		// Go to the parent or below the node
		if(par.Right != null) {
			par = par.Right; // Got to the child on the right node
			while(par.Left != null) par = par.Left; // Search the left most subtree of the right child

		} else {
			Node parent = par.Parent; // The current parent


			// Loop until we find a parent node for which it is a left child, or stop if we are at the root
			while(parent != null && parent.Left != par)
				{
					 par = parent;
				parent = par.Parent;
				}
			if(parent != null && parent.Left == par) par = parent;
			
			
			else par = null;
			// Return a null node
		}

		return par != null ? par.Item : null;
		}

		/// <summary>
		/// The displayitem flag is not read. The stack keeps only ancestors reached by going left,
		/// so the top is the in-order successor when there is no right subtree.
		/// </summary>
		private object GetNextItem(object item, bool displayitem)
		{
		   if (item == null || RootNode == null)
			   return null;

		   // Will contain the path to the first item
		   Node node = RootNode;
		   // Stack containing the last path down
		   Stack stack = new Stack();

		   // Get the first node and the path
		   while (node != null)
		   {
			   int comp = CompareItems(item, node.Item);
			   if(comp == 0)
				  break;
			   else if(comp < 0)
			   {
				  stack.Push(node);
				  node = node.Left;
			   }
			   else
				  node = node.Right;
		   }

		   // If not found
		   if(node == null) return null;

		   // This is the node iteration
		   if(node.Right != null)
		   {
			   // Go down the right side of the tree
			   node = node.Right;
			   while(node.Left != null)
			{
				// then as far down as we can go to the left (i.e. smaller items)
				stack.Push(node);
				node = node.Left;
			}
		   }
		   else
		   {
			   // If no right links, got back up
			   if(stack.Count > 0) // Go to the parent node
				  node = (Node)(stack.Pop());
			   else // Or stop if we are at the top
				  return null;
		   }

		return node.Item;
		}


		/// <summary>
		/// Mirror of GetNextItem: only ancestors reached by going right are kept, so the top is the
		/// predecessor when there is no left subtree.
		/// </summary>
		private object GetPreviousItem(object item, bool displayitem)
		{
		   if (item == null || RootNode == null)
			   return null;

		   // Will contain the path to the first item
		   Node node = RootNode;
		   // Stack containing the last path down
		   Stack stack = new Stack();

		   // Get the first node and the path
		   while (node != null)
		   {
			   int comp = CompareItems(item, node.Item);
			   if(comp == 0)
				  break;
			   else if(comp < 0)
				  node = node.Left;
			   else { stack.Push(node); node = node.Right; }
		   }

		   // If not found
		   if(node == null) return null;

		   // This is the node iteration
		   if(node.Left != null)
		   {
			   // Go down the left side of the tree
			   node = node.Left;
			   // Nodes pushed here are never popped, because the method returns right after. Only
			   // the stack top matters.
			   while(node.Right != null)
			{
				// then as far down as we can go to the right (i.e. larger items)
				stack.Push(node);
				node = node.Right;
			}
		   }
		   else
		   {
			   // If no left links, got back up
			   if(stack.Count > 0) // Go to the parent node
				  node = (Node)(stack.Pop());
			   else // Or stop if we are at the top
				  return null;
		   }

		return node.Item;
		}


		#region IList Members

		/// <summary>
		/// This method will return the object within the
		/// set at the specified 0-based index parameter.
		/// </summary>
		/// <param name="index">The index of the item to be returned.</param>
		public object this[int index]
		{
			get
			{
				// Guard lets index equal Count through; the descent then finds no node and throws
				// below.
				if(RootNode == null || index < 0 || index > RootNode.Count)
				   throw new IndexOutOfRangeException("Index is out of range of the values in the collection.");

				Node node = RootNode;
				int itemscum = 0;
				while (node != null)
		{
			// i is the in-order index of the node: the items before this subtree plus the nodes in
			// its left subtree.
			int i = itemscum + (node.Left != null ? node.Left.Count : 0);

			   if(index == i) return node.Item;
		   else if(index < i)
			{
			   node = node.Left;
			}
		   else
			{
			   itemscum += 1 + (node.Left != null ? node.Left.Count : 0);
			   node = node.Right;
			}
	   	   }

				   throw new IndexOutOfRangeException("Index is out of range of the values in the collection.");
			}
			set
			{
				// Nothing to do here... can't change keys without rebalancing
				// the tree
			}
		}

		/// <summary>
		/// Removing by index is not supported; this method does nothing.
		/// </summary>
		/// <param name="index">The index of the item.</param>
		public void RemoveAt(int index)
		{
		}

		/// <summary>
		/// This method will remove the specified value from the
		/// TreeSet.
		/// </summary>
		/// <param name="value">The value to be removed from the in-order binary tree</param>
		public void Remove(object value)
		{
			if(value == null) return;

			// Stack containing the path to the value
			Stack stack = new Stack();

			// Find the value by walking the tree down evaluting the compareto test pushing the
			// path to the value on the stack
			Node node = RootNode;
			while (node != null)
		{
			   int res = CompareItems(value, node.Item);
			   if(res == 0)
				break;
			else if(res < 0)
			{
			   stack.Push(node);
			   node = node.Left;
			}
			   else
			{
			   stack.Push(node);
			   node = node.Right;
			}
	   	}

			// If node is null we did not find the value
			if(node == null) return;

			// If node is the root node and count is 1 (there is only one item in the tree)
			if(node == RootNode && RootNode.Count == 1)
				{
				   Clear();
				   return;
				}

			// If the node we found have two children we first switch items with the child next
			// in order, that is we swap the value to delete with the largest node smaller than
			// the node
			if(node.Left != null && node.Right != null)
		{
			// Push the path down from the current node
				   stack.Push(node);

				   // Got to the child on the left node
				   Node rp = node.Left;
				   // Search the right most subtree of the left child
			while(rp.Right != null)
			{
			   stack.Push(rp);
			   rp = rp.Right;
			}

				   // Swap the referenced items
				   ITreeItem tempitem = node.Item;
				   node.Item = rp.Item;
				   rp.Item   = tempitem;
				   // Now node is the one child - it either has no children or a left
				   // child only - it can't have a right child because if it had we would have
				   // selected it as the largest smaller child node.
				   node = rp;
		}

		   // Rebalance tree by removing a black node with at most one child
		   // This is done by the following red-black tree delete algorithm

		   // Adjust count and totalheight of all nodes in the path down from the node
		   node.TotalHeight = (node.Left != null ? node.Left.TotalHeight : 0) +
			  (node.Right != null ? node.Right.TotalHeight : 0);

			// Count is decremented only on the path nodes, not on the unlinked node itself, which
			// is discarded.
			foreach(Node n in stack)
				{
				n.Count--;
			   n.TotalHeight = n.Item.ItemHeight + (n.Left != null ? n.Left.TotalHeight : 0) +
				  (n.Right != null ? n.Right.TotalHeight : 0);
				}

				// Fix the parent of the node - we know that the node has only one child
			Node parent = node.Parent;
			Node child = node.Left == null ? node.Right : node.Left; // child may be null
			Node sibbling = null;
			// Fix the sibbling of the node
			if(node.Parent != null) sibbling = (node.Parent.Left == node) ? node.Parent.Right :
			   node.Parent.Left;
			// It is useless to determine the sibbling of the child so we don't bother.

			// Case 1.0 Node is red (no need to fix the tree)
			if(node.Color == NodeColor.Red)
			{
				// Delete node
				if((node.Parent != null) && (node.Parent.Left == node))
				   node.Parent.Left = null;
				else if((node.Parent != null) && (node.Parent.Right == node))
				   node.Parent.Right = null;
			}
			// Case 1.1 Node is black and has a child which is red
			else if(child != null && child.Color == NodeColor.Red)
		{
				if((node.Parent != null) && (node.Parent.Left == node))
				   {
				   node.Parent.Left = child;
				   child.Parent = node.Parent;
				   }
			else if((node.Parent != null) && (node.Parent.Right == node))
				   {
				   node.Parent.Right = child;
				   child.Parent = node.Parent;
				   }
			else // No parent node, fix the root node
			{
				   RootNode = child;
				   child.Parent = null; // No parent anymore
			}
			child.Color = NodeColor.Black;
		}
			// Case 2: Node is black, and so is the potential child
			else
		{
		   // fix the trees parent link
		   bool childleft = false;
		   if((node.Parent != null) && (node.Parent.Left == node))
				   {
				   childleft = true;
				   node.Parent.Left = child;
				   }
		else if((node.Parent != null) && (node.Parent.Right == node))
				   {
				   childleft = false;
				   node.Parent.Right = child;
				   }

			 // Each pass either breaks out or continues one level higher with node, parent,
			 // sibling and childleft refreshed. A black non-root node always has a non-null
			 // sibling, which the dereferences below rely on.
			 while(true)
				{
			// If we have no parent, the sibbling will be null.
			if(parent == null) break;

			// Sibbling is red: rotate so that the sibbling becomes black
			if(sibbling.Color == NodeColor.Red)
			{
			   parent.Color = NodeColor.Red;
			   sibbling.Color = NodeColor.Black;
			   if(childleft)
			   {
				  RotateLeft(parent); sibbling = parent.Right;
			   }
					else
			   {
				  RotateRight(parent); sibbling = parent.Left;
			   }
			}

			// IF parent is Black and sibbling is black, and both of its children are black
					if(parent.Color == NodeColor.Black && sibbling.Color == NodeColor.Black &&
				   (sibbling.Right == null || sibbling.Right.Color == NodeColor.Black) &&
				   (sibbling.Left == null || sibbling.Left.Color == NodeColor.Black))
				   {
					sibbling.Color = NodeColor.Red;
					node = parent;
				  parent = node.Parent;
					  if(node.Parent != null)
					  {
						 sibbling = (parent.Left == node) ? parent.Right : parent.Left;
						 childleft = (parent.Left == node);
					  }
					  continue;
				   }

					// Parent is red, sibbling is black, and both of its children are black
					if(sibbling.Color == NodeColor.Black &&
				   (sibbling.Left == null || sibbling.Left.Color == NodeColor.Black) &&
				   (sibbling.Right == null || sibbling.Right.Color == NodeColor.Black))
				   {
					parent.Color = NodeColor.Black;
					sibbling.Color = NodeColor.Red;
					break;
				   }

					// Sibbling is black, its left child is red, and the node is left
					// child of parent
				 if(sibbling.Color == NodeColor.Black && sibbling.Left != null &&
					sibbling.Left.Color == NodeColor.Red && (sibbling.Right == null ||
							   sibbling.Right.Color == NodeColor.Black) && childleft)
				 {
					// Set the left child of the sibbling as the new sibbling
					Node newsibbling = sibbling.Left;
					RotateRight(sibbling);
							sibbling.Color = NodeColor.Red;
					newsibbling.Color = NodeColor.Black;
					sibbling = newsibbling;
					  }

					  // Sibbling is black, its right child is red, and
					  // the node is right child of parent
				 if(sibbling.Color == NodeColor.Black && sibbling.Right != null &&
					sibbling.Right.Color == NodeColor.Red && (sibbling.Left == null ||
							   sibbling.Left.Color == NodeColor.Black) && !childleft)
				 {
					// Set the right child of the sibbling as the new sibbling
					Node newsibbling = sibbling.Right;
					RotateLeft(sibbling);
							sibbling.Color = NodeColor.Red;
					newsibbling.Color = NodeColor.Black;
					sibbling = newsibbling;
					  }

					// Sibbling is black, its right child is red, and the node
					// is left child of parent
					if(sibbling.Color == NodeColor.Black && sibbling.Right != null &&
					   sibbling.Right.Color == NodeColor.Red && childleft)
						 {
						RotateLeft(parent);
							NodeColor tempcolor = parent.Color;
							parent.Color = sibbling.Color;
							sibbling.Color = tempcolor;
						sibbling.Right.Color = NodeColor.Black;
						break;
						 }

					// Sibbling is black, its left child is red, and the node
					// is right child of parent
				if(sibbling.Color == NodeColor.Black && sibbling.Left != null &&
					   sibbling.Left.Color == NodeColor.Red && !childleft)
						 {
							RotateRight(parent);
							NodeColor tempcolor = parent.Color;
							parent.Color = sibbling.Color;
							sibbling.Color = tempcolor;
						sibbling.Left.Color = NodeColor.Black;
						break;
					 }
				} // Delete slightly more complex node

		} // Node to delete is (one or both) child less

	} // Remove


		/// <summary>
		/// This method will check to see if the set contains a specific
		/// value
		/// </summary>
		/// <param name="value">The value to look for in the collection</param>
		/// <returns>true if the value exists, false otherwise.</returns>
		public bool Contains(object value)
		{
	   		if(value == null || RootNode == null) return false;

			Node node = RootNode;
			while(node != null)
	   {
				int res = CompareItems(value, node.Item);
		   if(res == 0) return true;
		   else if(res < 0) node = node.Left; else node = node.Right;
	   }
		   return false;
		}

		/// <summary>
		/// This method will return the 0-based index of the specified value
		/// within the collection.
		/// </summary>
		/// <param name="value">The value to look for within the collection.</param>
		/// <returns>The index of the value, or -1 if it is not found.</returns>
		public int IndexOf(object value)
		{
			if(value == null || RootNode == null) return -1;

			Node node = RootNode;
			int itemscum = 0;
			while(node != null)
	   {
		   int i = itemscum + (node.Left != null ? node.Left.Count : 0);

		   int res = CompareItems(value, node.Item);
		   if(res == 0) return i;
		   else if(res < 0) node = node.Left;
		else { itemscum += 1 + (node.Left != null ? node.Left.Count : 0); node = node.Right; }
	   }
		   return -1;
		}

		/// <summary>
		/// This method will insert a value into the tree in an ordered
		/// position.  Duplicates are not stored twice.
		/// </summary>
		/// <param name="value">The value to be added to the collection</param>
		/// <returns>Always 0.</returns>
		public int AddItem(ITreeItem value)
		{
			if(value == null)
				throw new ArgumentException("Cannot add null values to the TreeSet.", "value");

			// Variable to hold the new node to be inserted
			Node child = new Node(value);

			// If the Root node is null, just make the first node the root
			if(RootNode == null)
			   RootNode = child;
			else
			{
				// Start at the root node
				Node node = RootNode;

				// Try to insert node at its order position
				while (node != null)
				{
					// Update the count and height of the nodes when adding new items in the path down
					node.Count++;
					node.TotalHeight += child.TotalHeight;

					// Compare the item we try to insert with root node, in order to determine the direction
					// to proceed
					int res = CompareItems(child.Item, node.Item);
					// Every node on the path was already incremented on the way down, so a
					// duplicate must walk back up through Parent links and undo the increments
					// before any throw or return. Otherwise Count and TotalHeight would stay
					// inflated by one item.
					if(res == 0)
					{
						// Nothing is inserted, so undo the count and height updates on the path
						for(Node p = node; p != null; p = p.Parent)
						{
							p.Count--;
							p.TotalHeight -= child.TotalHeight;
						}

						// Duplicate value found. Decide what to do about it
						// based on the set's duplicate handling procotol.
						switch (mDuplicateHandling)
						{
							case OnDuplicate.Error:
								throw new ArgumentException("Attempted to add duplicate value to TreeSet.");
							case OnDuplicate.Replace:
								// Remove the old value
								// We have to remove and insert the item again to reposition the tree for
								// possibly new values.
								Remove(node.Item);
								// Add the new value
								AddItem(value);
								return 0;
							case OnDuplicate.Ignore:
								return 0; // Duplicate. Ignore.
						}

					}

					if(res > 0)
					{
						// If node value is greater than the parameter passed in
						if(node.Right == null)
						{
							// If the node has no right child, make the new node the right child of the original node
							// and update the parent reference to new child node
							node.Right = child;
							child.Parent = node;
							// Stop the loop
							node = null;
						}
						else
						{
							// if the node is not empty make the right node the new node to check against
							node = node.Right;
						}
					}
					else
					{
						// The value is less than the node value,
						// and if the node has no left child, make the new node the left child of the original node
						// and update the parent reference to new child node
						if(node.Left == null)
						{
							node.Left = child;
							child.Parent = node;
							// Stop the loop
							node = null;
						}
						else
						{
							// if the node is not empty make the left node the new node to check against
							node = node.Left;
						}
					}
				}
			}

			// Insert fix-up. A red parent breaks the no-red-red rule, and the loop either
			// recolours a red uncle and moves two levels up, or rotates once or twice and ends.
			// The rotations keep Count and TotalHeight correct on their own, so no further
			// aggregate work is needed here.
			Node n = child;
			while (n != RootNode && n.Parent.Color == NodeColor.Red)
			{
				if (n.Parent == n.Parent.Parent.Left)
				{
				   Node R = n.Parent.Parent.Right;
				   if (R != null && R.Color == NodeColor.Red)
				   {
				      n.Parent.Color = NodeColor.Black;
				      R.Color = NodeColor.Black;
				      n.Parent.Parent.Color = NodeColor.Red;
				      n = n.Parent.Parent;
				   }
				   else
				   {
				      // An inner grandchild is first rotated into the outer position, so the
				      // single rotation at the grandparent below can finish the repair.
				      if (n == n.Parent.Right)
				      {
				         n = n.Parent;
				         RotateLeft(n);
				      }
				      n.Parent.Color = NodeColor.Black;
				      n.Parent.Parent.Color = NodeColor.Red;
				      RotateRight(n.Parent.Parent);
				   }
				}
				else
				{
				   Node R = n.Parent.Parent.Left;
				   if (R != null && R.Color == NodeColor.Red)
				   {
				      n.Parent.Color = NodeColor.Black;
				      R.Color = NodeColor.Black;
				      n.Parent.Parent.Color = NodeColor.Red;
				      n = n.Parent.Parent;
				   }
				   else
				   {
				      if (n == n.Parent.Left)
				      {
				         n = n.Parent;
				         RotateRight(n);
				      }
				      n.Parent.Color = NodeColor.Black;
				      n.Parent.Parent.Color = NodeColor.Red;
				      RotateLeft(n.Parent.Parent);
				   }
				}
			}

			// The root is always forced black, since recolouring may have turned it red.
			RootNode.Color = NodeColor.Black;

			return 0; // All is good and the node has been inserted
		}




		/// <summary>
		/// The list is not fixed size, so this property always returns false.
		/// </summary>
		/// <value></value>
		public bool IsFixedSize
		{
			get
			{
				return false;
			}
		}

		/// <summary>
		/// Because the TreeSet is not in fact synchronized, this method will always return
		/// false. It is up to the user to guarantee synchronization!
		/// </summary>
		public bool IsSynchronized
		{
			get
			{
				return false;
			}
		}

		/// <summary>
		/// Gets the count of nodes in the tree
		/// </summary>
		public int Count
		{
			get
			{
				return (RootNode == null ? 0 : RootNode.Count);
			}
		}

		/// <summary>
		/// Not supported; this method does nothing.
		/// </summary>
		public void CopyTo(System.Array array, int index)
		{
		}

		/// <summary>
		/// Not supported; always returns null.
		/// </summary>
		public object SyncRoot
		{
			get
			{
				return null;
			}
		}

		/// <summary>
		/// This is the method that will return a IEnumerator
		/// so we can support the foreach in C#
		/// </summary>
		/// <returns>The IEnumerator interface</returns>
		public IEnumerator GetEnumerator()
		{
			return new TreeSetEnumerator(RootNode);
		}
		#endregion
	} // TreeSet
}
