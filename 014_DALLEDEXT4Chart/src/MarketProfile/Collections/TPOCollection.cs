/*
 * Keeps TPO items sorted in a red-black binary search tree in which every node also records the
 * size of its subtree, so the set stays balanced and can be indexed by rank. Order and equality
 * come from an IComparer, which is a TPOComparer unless another is passed in. Add walks down
 * raising the subtree counts, links a red leaf, and then recolors and rotates upward. Remove
 * unlinks a node, lowers the counts on its path, and runs a rotation fixup when a black node
 * leaves. Lookups, range queries and neighbor queries descend from the root and keep an explicit
 * stack of ancestors.
 */
using System;
using System.Collections;


namespace DALLEDEX.T4Chart.MarketProfile.Collections
{
	/// <summary>
	/// Add rejects items that the comparer finds equal to a stored one, so each key occurs at most
	/// once.
	/// </summary>
	internal sealed class TPOCollection : IEnumerable,ICollection
	{
		#region Node: Internal data structure for TreeSet as a red-black tree
		internal enum NodeColor
		{
			Black,Red
		}
		/// <summary>
		/// Parent links let the rotations and Add's duplicate rollback climb upward. Count is kept
		/// equal to 1 plus the Count of each non-null child.
		/// </summary>
		internal sealed class Node
		{
			private TPO mItem;
			public NodeColor Color;
			public Node Left=null;
			public Node Right=null;
			public Node Parent=null;
			//subtree node count
			public int Count=1;

			public Node(TPO item)
			{
				// New nodes start red, so inserting one never changes the black height of any
				// path; Add's fixup then repairs any red-red conflict.
				Color=NodeColor.Red;
				mItem=item;
			}

			public TPO Item
			{
				get{ return mItem; }
				set{ mItem=value; }
			}

			public override string ToString()
			{
				return String.Format("{0}{1}",mItem.ToString(),
					Color==NodeColor.Red ? "R" : "B");
			}
		}
		#endregion

		#region TreeSetEnumerator: Inorder TreeSet traversal
		/// <summary>
		/// In-order enumerator that keeps the path of unfinished ancestors on a stack instead of
		/// following Parent links.
		/// </summary>
		internal class TreeSetEnumerator :IEnumerator
		{
			private Node RootNode=null;
			private Stack stack=new Stack();
			internal TreeSetEnumerator(Node rootnode)
			{
				RootNode=rootnode;
				if(RootNode==null)
					return;
				stack.Push(RootNode);
				Node node=RootNode;
				while(node.Left!=null)
				{
					node=node.Left;
					stack.Push(node);
				}
				// Pushes a null sentinel above the leftmost node. The enumerator therefore starts
				// before the first item, and the first MoveNext only pops the sentinel, leaving
				// the smallest item on top.
				stack.Push(node.Left);
			}

			/// <summary>
			/// True while the stack still holds a node or the sentinel.
			/// </summary>
			public bool HasMoreElements()
			{
				return (stack.Count > 0);
			}
			#region IEnumerator Members

			public object Current
			{
				get
				{
					// The current item is the node on top of the stack, so this is only meaningful
					// after MoveNext has returned true.
					return((Node)stack.Peek()).Item;
				}
			}

			public bool MoveNext()
			{
				if(stack.Count==0)
					return false;
				if((Node)stack.Peek()==null)
					stack.Pop();
				else
				{
					// If the current node has a right subtree, its successor is the leftmost node
					// of that subtree, reached by pushing the right child and then its whole left
					// spine.
					if(((Node)stack.Peek()).Right!=null)
					{
						stack.Push(((Node)stack.Peek()).Right);
						while(((Node)stack.Peek()).Left!=null)
						{
							stack.Push(((Node)stack.Peek()).Left);
						}
					}
					else
					{
						// Without a right subtree, pops the finished node and then every ancestor
						// whose right child was just finished. Example: in the tree 5(3,7), after
						// 7 both 7 and 5 are popped, the stack empties and MoveNext returns false.
						Node backupnode=(Node)stack.Pop();
						while (stack.Count > 0 && 
							backupnode == ((Node)stack.Peek()).Right)
						{
							backupnode = (Node)stack.Pop();
						}
					}
				}

				if(stack.Count==0)
					return false;
				return true;
			}

			/// <summary>
			/// Rebuilds the same starting state as the constructor, including the null sentinel.
			/// </summary>
			public void Reset()
			{
				stack.Clear();
				if(RootNode==null)
					return;
				stack.Push(RootNode);
				Node node=RootNode;
				while(node.Left!=null)
				{
					node=node.Left;
					stack.Push(node);
				}
				stack.Push(node.Left);
			}

			#endregion
		}
		#endregion

		#region TPOCollection methods + properties

		/// <summary>
		/// Decides both sort order and equality for every operation except Contains(double).
		/// </summary>
		private IComparer ItemComparer;
		private Node RootNode;
		
		public TPOCollection()
		{
			ItemComparer = new TPOComparer();
			RootNode = null;
		}
		
		/// <summary>
		/// A null comparer is accepted. CompareItems then treats every pair as equal, while Add,
		/// Remove, Contains(object) and IndexOf call the comparer directly.
		/// </summary>
		public TPOCollection(IComparer itemcomparer)
		{
			ItemComparer = itemcomparer;			
			RootNode = null;
		}
		
		public bool IsEmpty()
		{
			return (RootNode == null);
		}
		
		/// <summary>
		/// Only drops the root; Count and IsEmpty follow because both read the root.
		/// </summary>
		public void Clear()
		{
			RootNode = null;
		}
		
		/// <summary>
		/// The smallest item is the leftmost node. Returns null on an empty collection, whereas
		/// GetLastItem returns TPO.Empty.
		/// </summary>
		public TPO GetFirstItem()
		{
			if (RootNode == null)
			{
				return null;
			}
        
			Node x = RootNode;
			while (x.Left != null)
			{
				x = x.Left;
			}
			return x.Item;
		}
		
		public TPO GetLastItem()
		{
			if (RootNode == null)
			{
				return TPO.Empty;
			}
			Node x = RootNode;
			while (x.Right != null)
			{
				x = x.Right;
			}
			return x.Item;
		}
		
		public override string ToString()
		{
			if (RootNode == null)
			{
				return "<empty>";
			}
			return PrintNode(RootNode);
		}

		/// <summary>
		/// Produces one line per node in preorder: the node's item and color, then each child's
		/// item and color, with "*" for a missing child.
		/// </summary>
		private string PrintNode(Node n)
		{			
			string istr = n.Item.ToString();
			string c = (n.Color == NodeColor.Black)? "B" : "R";
			string lstr;
			string rstr;
			string lc = " ";
			string rc = " ";
			if (n.Left != null)
			{
				lstr = n.Left.Item.ToString();
				lc = (n.Left.Color == NodeColor.Black)? "B" : "R";
			}
			else
				lstr = "*";
			if (n.Right != null)
			{
				rstr = n.Right.Item.ToString();
				rc = (n.Right.Color == NodeColor.Black) ? "B" : "R";
			}
			else
				rstr = "*";
			
			string ret = String.Format("{0,4}{1}   -   {2,4}{3}   -   {4,4}{5}\r\n",
									istr,c,lstr,lc,rstr,rc);
			
			if (n.Left != null)
			{
				ret+=PrintNode(n.Left);
			}
			if (n.Right != null)
			{
				ret+=PrintNode(n.Right);
			}
			return ret;
		}

		/// <summary>
		/// Binary search that returns the stored instance comparing equal to tpo, which may be a
		/// different object than tpo, or null when nothing matches.
		/// </summary>
		public TPO GetItem(TPO tpo)
		{
			Node node = RootNode;
			Stack st = new Stack();
			while (node != null)
			{
				int compare_result = CompareItems(tpo, node.Item);
				if (compare_result == 0)
				{
					return node.Item;
				}
				else if (compare_result < 0)
				{
					st.Push(node);
					node = node.Left;
				}
				else
				{
					node = node.Right;
				}
			}
			return null;
		}

		//returns an empty array if no element found - start,end search times included in the range
		public TPO[] GetItemsInRange(TPO start,TPO end)
		{			
			if (RootNode == null || start == null || end == null)
			{
				return new TPO[0];
			}
			Node n = RootNode;
			Stack st = new Stack();
			// Descends toward start; st collects the nodes where the path turned left, which are
			// the ancestors larger than start, with the closest on top.
			while (n != null)
			{
				int compare_result = CompareItems(start, n.Item);
				if (compare_result == 0)
				{
					break;
				}
				else if (compare_result < 0)
				{
					st.Push(n);
					n = n.Left;
				}
				else
				{
					n = n.Right;
				}
			}
			// No exact match and no larger ancestor means every item is smaller than start.
			if (n == null && st.Count == 0)
				return new TPO[0];
			
			// Without an exact match, the last ancestor passed on the left is the smallest item
			// above start, so the walk begins there. Example: for items 1 to 5, start 2.5 and end
			// 4, the walk begins at 3, collects 3 and 4, and stops when 5 exceeds end.
			if(n==null)
				n=(Node)st.Pop();
			
			ArrayList	a=new ArrayList();
			while (n != null)
			{
				// The starting node is checked here too, because it may already lie above end.
				if(CompareItems(end,n.Item)>=0)
					a.Add(n.Item);
				// Advances to the in-order successor: the leftmost node of the right subtree, or
				// else the nearest stacked larger ancestor.
				if (n.Right != null)
				{
					n = n.Right;
					while (n.Left != null)
					{
						st.Push(n);
						n = n.Left;
					}
				}
				else
					//n.Right == null
				{
					if (st.Count > 0)
						n = (Node)st.Pop();
					else
						n = null;
				}
				// Stops once the successor is above end, so the result holds the items from start
				// to end inclusive, in ascending order.
				if(n!=null)
				{
					int i=CompareItems(end,n.Item);
					if(i<0)
						n=null;
				}
			}			
			return (TPO[])a.ToArray(typeof(TPO));
		}

		/// <summary>
		/// Returns the item right after tpo in sort order. Returns null when the tree is empty,
		/// when tpo is not present, or when tpo is the largest item.
		/// </summary>
		public TPO GetNextItem(TPO tpo)
		{
			if (RootNode == null)
			{
				return null;
			}
        
			Node n = RootNode;
			Stack st = new Stack();
			while (n != null)
			{
				int ret = CompareItems(tpo, n.Item);
				if (ret == 0)
				{
					//found node
					break;
				}
				else if (ret < 0)
				{
					// Only ancestors where the search went left are stacked, since those are the
					// candidates larger than tpo.
					st.Push(n);
					n = n.Left;
				}
				else
				{
					n = n.Right;
				}
			}
			if (n == null)
			{
				return null;
			}
			while (n != null)
			{
				// With no right subtree the successor is the nearest stacked larger ancestor;
				// otherwise it is the leftmost node of the right subtree.
				if (n.Right == null)
				{
					if (st.Count > 0)
						n = (Node)st.Pop();
					else
						return null;
				}
				else
				{
					n = n.Right;
					while (n.Left != null)
					{
						st.Push(n);
						n = n.Left;
					}
				}
				return n.Item;
			}
			return null;
		}

		/// <summary>
		/// Mirror of GetNextItem. Returns the item right before tpo, or null when the tree is
		/// empty, tpo is absent, or tpo is the smallest item.
		/// </summary>
		public TPO GetPreviousItem(TPO tpo)
		{
			if (RootNode == null)
			{
				return null;
			}
        
			Node n = RootNode;
			Stack st = new Stack();
			while (n != null)
			{
				int ret = CompareItems(tpo, n.Item);
				if (ret == 0)
				{
					//found node
					break;
				}
				else if (ret < 0)
				{
					n = n.Left;
				}
				else
				{
					// Stacks the ancestors where the search went right, which are the candidates
					// smaller than tpo. The predecessor is the nearest of them, or the rightmost
					// node of the left subtree.
					st.Push(n);
					n = n.Right;
				}
			}
			if (n == null)
			{
				return null;
			}
			while (n != null)
			{
				if (n.Left == null)
				{
					if (st.Count > 0)
						n = (Node)st.Pop();
					else
						return null;
				}
				else
				{
					n = n.Left;
					while (n.Right != null)
					{
						st.Push(n);
						n = n.Right;
					}
				}
				return n.Item;
			}
			return null;
		}

		/// <summary>
		/// Falls back to 0, meaning equal, when no comparer is set.
		/// </summary>
		private int CompareItems(TPO item1,TPO item2)
		{
			int ret=0;
			if (ItemComparer != null)
			{
				ret = ItemComparer.Compare(item1, item2);
			}
			return ret;
		}

		
		/// <summary>
		/// Makes node's right child its parent. Node keeps itself, its left subtree and right's
		/// former left subtree; right gains everything node had. Example: a node with Count 5 whose
		/// right child has Count 3 and a left subtree of 1 ends with 5-3+1 = 3, and right ends with
		/// 3+3-1 = 5.
		/// </summary>
		private void RotateLeft(Node node)
		{
			Node right = node.Right;
			node.Right = right.Left;

			// compute sub-tree sizes

			node.Count  -= right.Count;
			node.Count	+= (node.Right != null)  ? node.Right.Count : 0;
			right.Count += node.Count;
			right.Count -= (right.Left != null) ? right.Left.Count : 0;

			if (right.Left  != null) right.Left.Parent  = node;
			if (right != null) right.Parent = node.Parent;

			if (node.Parent != null)
			{
				if (node == node.Parent.Left)
					node.Parent.Left = right;
				else
					node.Parent.Right = right;
			}
			else
				RootNode = right;

			right.Left = node;
			if (node != null) node.Parent = right;
		}
		
		/// <summary>
		/// Mirror of RotateLeft; the counts change the same way with left and right swapped.
		/// </summary>
		private void RotateRight(Node node)
		{
			Node left = node.Left;
			node.Left = left.Right;
			
			// compute sub-tree sizes
			node.Count  -= left.Count;
			node.Count	+= (node.Left != null) ? node.Left.Count : 0;
			left.Count += node.Count;
			left.Count -= (left.Right != null) ? left.Right.Count : 0;

			if (left.Right != null) left.Right.Parent = node;
			if (left     != null)   left.Parent = node.Parent;
			if (node.Parent != null)
			{
				if (node == node.Parent.Right)
					node.Parent.Right = left;
				else
					node.Parent.Left = left;
			}
			else
				RootNode = left;

			left.Right = node;
			if (node != null) node.Parent = left;
		}

		//finds 'index'-th element in the tree
		//runs in O(height of tree)
		public object this[int index]
		{
			get
			{
				// Rejects a negative index or an empty tree. An index that passes this check but
				// is not below Count ends the walk at a null child and reaches the second throw.
				if (RootNode == null || index < 0 || index > RootNode.Count)
				{
					throw new IndexOutOfRangeException("Index is out of range of the values in the collection.");
				}
				Node n = RootNode;
				// runningindex counts the items that sort before the current subtree.
				int runningindex = 0;
				while (n != null)
				{
					// The current node's rank is runningindex plus the size of its left subtree.
					// Example: if the root's left subtree has 2 items, the root has rank 2. Index
					// 4 then goes right with runningindex 3 and needs rank 1 inside the right
					// subtree.
					int leftCount = runningindex + (n.Left != null ? n.Left.Count : 0);
					if (index == leftCount)
					{
						return n.Item;
					}
					else if (index < leftCount)
					{
						n = n.Left;
					}
					else
					{
						runningindex += 1 + (n.Left != null ? n.Left.Count : 0);
						n = n.Right;
					}
				}
				throw new IndexOutOfRangeException("*** Index is out of range of the values in the collection.");
			}
			set
			{
                //cannot change indexed value
			}
		}

		/// <summary>
		/// Removes the item that compares equal to value, and does nothing for null or an absent
		/// item. A node with two children takes its in-order predecessor's item, and that
		/// predecessor node, which has at most one child, is unlinked instead.
		/// </summary>
		public void Remove(object value)
		{
			if(value == null)
				return;
			Stack q = new Stack();
			Node parent=null;
			Node curr = RootNode;
			while (curr != null)
			{
				int cmp = ItemComparer.Compare(value, curr.Item);
				if (cmp == 0)
				{
					break;
				}
				else if (cmp < 0)
				{
					// q records every ancestor of the node to be unlinked, for the Count updates
					// below.
					q.Push(curr);
					curr = curr.Left;
				}
				else
				{
					q.Push(curr);
					curr = curr.Right;
				}
			}
			if (curr == null)
				return;

			//removing the root node
			if (curr == RootNode && RootNode.Count == 1)
			{
				Clear();
				return;
			}
			if (curr.Left != null && curr.Right != null)
			{
				// curr is pushed too, because it stays in the tree and loses one descendant.
				q.Push(curr);
				Node half = curr.Left;
				while (half.Right != null)
				{
					q.Push(half);
					half = half.Right;
				}
				curr.Item = half.Item;
				curr = half;
			}
			// Each node on the path from the root to the unlinked node loses one item from its
			// subtree.
			foreach (Node n in q)
				n.Count--;
			parent = curr.Parent;
			// The node being unlinked has at most one child, and that child takes its place.
			Node child = (curr.Left == null) ? curr.Right : curr.Left;
			Node sibling = null;
			if (curr.Parent != null)
				sibling = (curr.Parent.Left == curr) ? curr.Parent.Right : curr.Parent.Left;

			if (curr.Color == NodeColor.Red)
			{
				//A red node cannot have both its children referenced
				//a red terminal node has at least one null-reference, a 
				//doubly-null reference in turn indicates it's either the root node (of which 
				//we've already dealt with), or a terminal node wherein null-references 
				//logically reflect its absence in the tree.
				if (curr.Parent != null && curr.Parent.Left == curr)
					curr.Parent.Left = null;
				else if (curr.Parent != null && curr.Parent.Right == curr)
					curr.Parent.Right = null;
			}
			else
			{
				//if the child is red, it replaces the removed node
				//and we merely change its color to black
				if (child != null && child.Color == NodeColor.Red)
				{
					if (curr.Parent != null && curr.Parent.Left == curr)
					{
						curr.Parent.Left = child;
						child.Parent = curr.Parent;
					}
					else if (curr.Parent != null && curr.Parent.Right == curr)
					{
						curr.Parent.Right = child;
						child.Parent = curr.Parent;					
					}
					else //(curr.Parent == null)
					{
						RootNode = child;
						child.Parent = null;
					}
					child.Color = NodeColor.Black;
				}
				else
				{
					//fixup node will now be black, which will create a linear imbalance
					//in the tree so we need to fix it
					bool isLeft = false;
					if (curr.Parent != null && curr.Parent.Left == curr)
					{
						isLeft = true;
						curr.Parent.Left = child;
					}
					else if (curr.Parent != null && curr.Parent.Right == curr)
					{
						isLeft = false;
						curr.Parent.Right = child;
					}
					// Handles a removed black node with no red child, which leaves the child's
					// side one black short. Each pass works on parent, sibling and isLeft. The
					// loop returns at the root or after a terminal recoloring or rotation;
					// otherwise it moves the shortage up to parent.
					while (true)
					{
						if (parent == null)//curr == root
						{
							return;
						}
						//sibling must not be null because if curr is black, than sibling cannot be leaf
						//since height(curr) = k >= 0, so height(sibling) >= 0
						//sibling is either red or black
						if(sibling.Color == NodeColor.Red)
						{
							// A red sibling is turned black and rotated above parent, so the new
							// sibling is black and the later cases apply.
							parent.Color = NodeColor.Red;
							sibling.Color = NodeColor.Black;
							if(isLeft)
							{
								RotateLeft(parent);
								sibling = parent.Right;
							}
							else
							{
								RotateRight(parent);
								sibling = parent.Left;
							}
						}
						// When parent, sibling and the sibling's children are all black, making
						// the sibling red shortens its side too. The shortage then moves up, and
						// the loop repeats with parent as curr.
						if (parent.Color == NodeColor.Black && sibling.Color == NodeColor.Black
							&& (sibling.Right == null || sibling.Right.Color == NodeColor.Black)
							&& (sibling.Left == null || sibling.Left.Color == NodeColor.Black))
						{
							sibling.Color = NodeColor.Red;
							curr = parent;
							parent = curr.Parent;
							if (curr.Parent != null)
							{
								sibling = (parent.Left == curr) ? parent.Right : parent.Left;
								isLeft = (parent.Left == curr) ? true : false;
							}
							continue;
						}
						//parent is red, sibling and its children are black
						if (sibling.Color == NodeColor.Black
							&& (sibling.Left == null || sibling.Left.Color == NodeColor.Black)
							&& (sibling.Right == null || sibling.Right.Color == NodeColor.Black))
						{
							parent.Color = NodeColor.Black;
							sibling.Color = NodeColor.Red;
							return;
						}
						//parent can be either black or red
						//sibling can be either red or black
						//sibling's children can be black (null), red or mixed
						if (sibling.Color == NodeColor.Black && sibling.Left != null
							&& sibling.Left.Color == NodeColor.Red
							&& (sibling.Right == null || sibling.Right.Color == NodeColor.Black) && isLeft)
						{
							// When the near nephew is red and the far one black, rotating the
							// sibling moves the red child to the far side so the terminal case
							// below applies. The next block mirrors this for a right-side curr.
							Node temp = sibling.Left;
							RotateRight(sibling);
							sibling.Color = NodeColor.Red;
							temp.Color = NodeColor.Black;
							sibling = temp;
						}
						//if structure mirrored
						if (sibling.Color == NodeColor.Black && sibling.Right != null
							&& sibling.Right.Color == NodeColor.Red
							&& (sibling.Left == null || sibling.Left.Color == NodeColor.Black) && !isLeft)
						{
							Node temp=sibling.Right;
							RotateLeft(sibling);
							sibling.Color = NodeColor.Red;
							temp.Color = NodeColor.Black;
							sibling = temp;
						}
						//sibling is black
						//sibling has a right red child and possibly a left black (null)child
						if (sibling.Color == NodeColor.Black && sibling.Right != null
							&& sibling.Right.Color == NodeColor.Red && isLeft)
						{
							// When the far nephew is red, rotating parent toward curr, swapping
							// the colors of parent and sibling, and blackening the far nephew adds
							// the missing black to curr's side and ends the fixup.
							RotateLeft(parent);
							//Swap the colors
							NodeColor c = parent.Color;
							parent.Color = sibling.Color;
							sibling.Color = c;
							//Set sibling's right child black
							sibling.Right.Color = NodeColor.Black;
							return;
						}
						//mirrored the previous one
						if (sibling.Color == NodeColor.Black && sibling.Left != null
							&& sibling.Left.Color == NodeColor.Red && !isLeft)
						{
							RotateRight(parent);
							//Swap the colors
							NodeColor c = parent.Color;
							parent.Color = sibling.Color;
							sibling.Color = c;
							//Set sibling's left child black
							sibling.Left.Color = NodeColor.Black;
							return;
						}
					}//while (true)
				} //node is black
			}//node is red
		}//Remove

		/// <summary>
		/// Compares prc with each node's Price alone and branches on that result, not on the
		/// comparer's order.
		/// </summary>
		public bool Contains(double prc)
		{
			if (RootNode == null)
			{
				return false;
			}
			Node n = RootNode;
			while (n != null)
			{
				int cmp = prc.CompareTo(n.Item.Price);
				if (cmp == 0)
				{
					//found node
					return true;
				}
				else if (cmp < 0)
				{
					n = n.Left;
				}
				else
				{
					n = n.Right;
				}
			}
			return false;
		}

		/// <summary>
		/// Membership is decided by the comparer, not by reference, so any object that compares
		/// equal counts as present.
		/// </summary>
		public bool Contains(object value)
		{
			if (value == null || RootNode == null)
			{
				return false;
			}
        
			Node n = RootNode;
			while (n != null)
			{
				int ret = ItemComparer.Compare(value, n.Item);
				if (ret == 0)
				{
					//found node
					return true;
				}
				else if (ret < 0)
				{
					n = n.Left;
				}
				else
				{
					n = n.Right;
				}
			}
			return false;
		}

		/// <summary>
		/// Returns the zero-based sorted position of the item equal to value, built from left
		/// subtree sizes as in the indexer. Returns -1 when value is absent or null.
		/// </summary>
		public int IndexOf(object value)
		{
			if (value == null || RootNode == null)
			{
				return -1;
			}
        
			Node n = RootNode;
			int runningindex = 0;
			while (n != null)
			{
				int leftCount = runningindex + (n.Left != null ? n.Left.Count : 0);
				int ret = ItemComparer.Compare(value, n.Item);
				if (ret == 0)
				{
					//found node
					return leftCount;
				}
				else if (ret < 0)
				{
					n = n.Left;
				}
				else
				{
					runningindex += 1 + (n.Left != null ? n.Left.Count : 0);
					n = n.Right;
				}
			}
			return -1;
		}
		
		/// <summary>
		/// Always returns 0; duplicates throw after the counts raised on the path are restored.
		/// </summary>
		public int Add(TPO value)
		{
			//duplicate nodes cannot be inserted
			if (value == TPO.Empty)
			{
				throw new ArgumentException("Cannot add null/empty values to the TPOCollection.", "value");
			}
        
			// Descends like a search and links the new red node as a leaf.
			Node x = new Node(value);
			Node p;
			if (RootNode == null)
			{
				RootNode = x;
			}
			else
			{
				Node n = RootNode;
				while (n != null)
				{
					// Counts are raised on the way down before the insert is known to succeed,
					// which is why the duplicate branch rolls them back.
					n.Count++;
					int cmp = ItemComparer.Compare(x.Item, n.Item);
					if (cmp == 0)
					{
						// Walks Parent links from the matching node up to the root, undoing
						// exactly the increments made on this path.
						for (Node m = n; m != null; m = m.Parent)
							m.Count--;
						throw new ArgumentException("Attempted to add duplicate value to TPOCollection.");
					}
					else if (cmp > 0)
					{
						if (n.Right == null)
						{
							n.Right = x;
							x.Parent = n;
							n = null;
						}
						else
						{
							n = n.Right;
						}
					}
					else
					{
						if (n.Left == null)
						{
							n.Left = x;
							x.Parent = n;
							n = null;
						}
						else
						{
							n = n.Left;
						}
					}
				}
			}
        
			//color the node red
			//color the root black (property 2)
			//if the parent of the node to be inserted is black we're done
			//since the #black nodes on the path is not changed (prop. 5)
			//if the parent is red, we need to fix this
			//parent(z) is red, thus not the root node, thus grandparent must exist
			//parent can be either a left or a right child
			//in either case uncle can be red, black or null
			//loop invariant: P(k) = node is red
        
			p = x;
			// Repairs a red node with a red parent. A red parent is never the root, so the
			// grandparent exists.
			while (p != RootNode && p.Parent.Color == NodeColor.Red)
			{
				if (p.Parent == p.Parent.Parent.Left)
				{
					//uncle
					Node u = p.Parent.Parent.Right;
					// With a red uncle, parent and uncle turn black and the grandparent red, which
					// keeps black heights; the check then repeats at the grandparent.
					if (u != null && u.Color == NodeColor.Red)
					{
						p.Parent.Color       = NodeColor.Black;
						u.Color		         = NodeColor.Black;
						p.Parent.Parent.Color = NodeColor.Red;
						p = p.Parent.Parent;
					}
					else
					{
						// With a black or missing uncle, a node on the inner side is first rotated
						// to the outer side. Recoloring and a rotation at the grandparent then end
						// the loop.
						if (p == p.Parent.Right)
						{
							p = p.Parent;
							RotateLeft(p);
						}
						p.Parent.Color       = NodeColor.Black;
						p.Parent.Parent.Color = NodeColor.Red;
						RotateRight(p.Parent.Parent);
					}
				}
				else
				{
					//uncle
					Node u = p.Parent.Parent.Left;
					if (u != null && u.Color == NodeColor.Red)
					{
						p.Parent.Color	     = NodeColor.Black;
						u.Color		         = NodeColor.Black;
						p.Parent.Parent.Color = NodeColor.Red;
						p = p.Parent.Parent;
					}
					else
					{
						if (p == p.Parent.Left)
						{
							p = p.Parent;
							RotateRight(p);
						}
						p.Parent.Color       = NodeColor.Black;
						p.Parent.Parent.Color = NodeColor.Red;
						RotateLeft(p.Parent.Parent);
					}
				}
			}
        
			// color the root black
			RootNode.Color = NodeColor.Black;
        
			return 0;
		}
		
		public bool IsSynchronized
		{
			get{
				return false;
			}
		}
		
		/// <summary>
		/// Runs in constant time, because the root's subtree count covers the whole tree.
		/// </summary>
		public int Count
		{
			get{
				return (RootNode == null) ? 0 : RootNode.Count;
			}
		}

		public void CopyTo(Array array, int index)
		{
			//not implemented
		}

		public object SyncRoot
		{
			get{
				return null;
			}
		}

		#endregion

		#region IEnumerable Members

		/// <summary>
		/// Yields the items in ascending comparer order.
		/// </summary>
		public IEnumerator GetEnumerator()
		{
			//inorder traversal
			return new TreeSetEnumerator(RootNode);
		}

		#endregion
	}
}
