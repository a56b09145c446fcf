/*
 * Keeps grid rows in a red-black tree ordered by an IComparer, where each node also caches its
 * subtree's node count and summed display height. Lookups by index, pixel offset or range walk
 * down from the root and add up left-subtree totals to turn a position into a row. AddItem and
 * RemoveItem rebalance with rotations that keep both totals in step. After each change,
 * group-start markers (StartsGroup) and grouped heights of neighbouring rows are recomputed
 * through the shared Grouping, and AdjustNodeHeights carries each height change along the root
 * path. Collapsing or expanding a group walks its rows in order, and FixNode stacks carry the
 * height changes up to the ancestors.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Diagnostics;

namespace DALLEDEX.T4Grid.GridData.SortedCollection
{
  /// <summary>
  /// Holds each row once. A row the comparer rates equal to one already stored is rejected on
  /// insert, and every search, insert and removal uses that same ordering.
  /// </summary>
  internal sealed class TreeSet : IEnumerable, ICollection, IDisplayRowCollection
  {
    #region Node

    /// <summary>
    /// A tree node. Besides the links, it carries subtree aggregates that rotations, inserts and
    /// removals must keep consistent for the index and height lookups to work.
    /// </summary>
    internal sealed class Node
    {
      private IDataRow mItem;
      public NodeColor Color;
      /// <summary>
      /// Display height of this subtree. Queries treat it as this row's GroupedHeight plus the left
      /// and right subtree totals, so any change to a row's GroupedHeight has to be added to every
      /// ancestor as well.
      /// </summary>
      public int TotalHeight;
      /// <summary>
      /// Number of nodes in this subtree, including this one. The indexer and IndexOf turn it into
      /// a zero-based rank.
      /// </summary>
      public int Count = 1;
      public Node Left;
      public Node Right;
      /// <summary>
      /// Parent links are needed by the rotations and by the Node-based predecessor and successor
      /// lookups, which climb toward the root.
      /// </summary>
      public Node Parent;

      public Node(IDataRow item)
      {
        // A new node starts red so the black height of every path stays the same; AddItem's fix-up
        // loop then repairs any red-red pair. The starting TotalHeight is the raw Height, matching
        // the GroupedHeight that AddItem assigns afterwards.
        Color = NodeColor.Red;
        mItem = item;
        this.TotalHeight = item.Height;
      }

      public IDataRow Item
      {
        get { return mItem; }
        set { mItem = value; }
      }

      public override string ToString()
      {
        return string.Format(
          "{0}{1}",
          mItem.ToString(),
          Color == NodeColor.Red ? "R" : "B"
          );
      }
    }

    #endregion

    #region TreeSetEnumerator

    /// <summary>
    /// Walks the nodes in order with an explicit stack. After construction or Reset, the stack
    /// holds the root's leftmost path plus a null on top, so the first MoveNext only pops that null
    /// and lands on the smallest row.
    /// </summary>
    internal sealed class TreeSetEnumerator : IEnumerator
    {
      private Node RootNode;
      private Stack stack = new Stack();

      internal TreeSetEnumerator(Node rootnode)
      {
        this.RootNode = rootnode;

        if (RootNode == null)
          return;

        // The root and every left child down to the smallest node are pushed; these are the nodes
        // still waiting to be visited.
        this.stack.Push(RootNode);
        Node current = RootNode;
        while (current.Left != null)
        {
          current = current.Left;
          stack.Push(current);
        }
        // Pushes current.Left, which is null here. This null is the placeholder that the first
        // MoveNext removes.
        stack.Push(current.Left);
      }

      /// <summary>
      /// True while anything is on the stack, including the initial null placeholder.
      /// </summary>
      public bool HasMoreElements()
      {
        return stack.Count > 0;
      }

      public object Current
      {
        // After a MoveNext that returned true, the node on top of the stack is the current one.
        get { return ((Node)stack.Peek()).Item; }
      }

      public bool MoveNext()
      {
        if (stack.Count == 0)
          return false;

        // The first call only discards the initial null, which leaves the smallest node on top.
        if ((Node)stack.Peek() == null)
          stack.Pop();
        else if (((Node)stack.Peek()).Right != null)
        {
          // With a right subtree, the next node is that subtree's leftmost node. The current node
          // stays underneath it and is discarded later, during the upward climb.
          stack.Push(((Node)stack.Peek()).Right);
          while (((Node)stack.Peek()).Left != null)
          {
            stack.Push(((Node)stack.Peek()).Left);
          }
        }
        else
        {
          // With no right subtree, this pops the current node and keeps popping while each popped
          // node was the right child of the node below it, because those ancestors were already
          // visited. Example: after visiting C, the right child of B, which is the left child of
          // A, the loop pops C and then B and stops with A on top as the next node.
          for (Node n = (Node)stack.Pop(); stack.Count > 0 && n == ((Node)stack.Peek()).Right; n = (Node)stack.Pop())
          {
          }
        }
        // When the climb empties the stack, the largest node has been visited and enumeration
        // ends.
        if (stack.Count == 0)
          return false;

        Debug.Assert((Node)stack.Peek() != null);
        return true;
      }

      /// <summary>
      /// Rebuilds the same starting state as the constructor: the root's left spine with a null
      /// placeholder on top.
      /// </summary>
      public void Reset()
      {
        stack.Clear();

        if (RootNode == null)
          return;

        this.stack.Push(RootNode);
        Node current = RootNode;
        while (current.Left != null)
        {
          current = current.Left;
          stack.Push(current);
        }
        stack.Push(current.Left);
      }
    }

    #endregion

    #region FixNode

    /// <summary>
    /// Pairs a node on a root path with a pending TotalHeight change. Collapse and expand add each
    /// row's height change to the entry on top, and FixNodes applies the entries and hands each Adj
    /// to the entry below it, so every ancestor receives the sum of its descendants' changes.
    /// </summary>
    private class FixNode
    {
      public Node Node;
      public int Adj;

      public FixNode(Node n, int adj)
      {
        this.Node = n;
        Adj = adj;
      }

      public FixNode(Node n)
      {
        this.Node = n;
      }
    }

    #endregion

    #region PrivateFields

    /// <summary>
    /// The ordering used by every search. When it is null, CompareItems returns 0 for every pair,
    /// so each search stops at the root.
    /// </summary>
    private IComparer mItemComparer;
    private Node RootNode;

    /// <summary>
    /// Shared grouping state: number of levels, header row height, collapsed group ids and grouping
    /// mode. Its IsEmpty switches off all group bookkeeping.
    /// </summary>
    private Grouping mGrouping = new Grouping();
    /// <summary>
    /// Used only by the debug printers, to catch a RowId that is reached twice during one print.
    /// </summary>
    private Hashtable visited = new Hashtable();

    #endregion

    #region ConstructorsDestructors

    public TreeSet()
    {
      // The framework Comparer with the current culture needs the rows themselves to be
      // comparable.
      mItemComparer = new Comparer(CultureInfo.CurrentCulture);
      this.RootNode = null;
    }

    public TreeSet(IComparer itemcomparer)
    {
      mItemComparer = itemcomparer;
      this.RootNode = null;
    }

    /// <summary>
    /// Uses the caller's Grouping instance, so collapse and expand state set through it is visible
    /// here.
    /// </summary>
    public TreeSet(IComparer itemcomparer, Grouping grouping)
    {
      mItemComparer = itemcomparer;
      mGrouping = grouping;
      this.RootNode = null;
    }

    #endregion

    #region PublicPropertiesAndMethods


    public Grouping Grouping
    {
      get { return mGrouping; }
    }

    /// <summary>
    /// Exposes the tree's own ordering, so callers can compare rows the same way the tree places
    /// them.
    /// </summary>
    public int CompareRows(IDataRow row1, IDataRow row2)
    {
      return CompareItems(row1, row2);
    }

    public bool IsEmpty()
    {
      return RootNode == null;
    }

    /// <summary>
    /// Drops the whole tree at once. The rows keep whatever StartsGroup and GroupedHeight values
    /// they had.
    /// </summary>
    public void Clear()
    {
      RootNode = null;
    }

    public IComparer ItemComparer
    {
      get { return mItemComparer; }
    }

    /* Returns sum of the Height of items that are above the given row
     * Returns 0 if row is first row in view, if row is null
     * or if row is not in the collection
     */
    public int GetHeightToItem(IDataRow row)
    {
      // Returns 0 for a null row and for an empty tree.
      if (row == null || RootNode == null)
        return 0;

      Node n = RootNode;
      int yloc = 0, cmpval;

      while (n != null)
      {
        cmpval = CompareItems(row, n.Item);

        if (cmpval == 0)
          break;
        else if (cmpval < 0)
          n = n.Left;
        else
        {
          // When the search goes right, this node and its entire left subtree lie above the target
          // row. Example: a root with GroupedHeight 20 and a left total of 40, then a right child
          // whose left total is 10 and which is the target: 40 + 20 + 10 = 70.
          yloc += n.Item.GroupedHeight + (n.Left != null ? n.Left.TotalHeight : 0);
          n = n.Right;
        }
      }
      // The row was not found, so the result is 0, the same as for the first row.
      if (n == null)
        return 0;
      // The target's own left subtree also lies above it.
      return yloc + (n.Left != null ? n.Left.TotalHeight : 0);
    }

    /// <summary>
    /// offset is both input and output: on return it holds the top of the first row that covers the
    /// requested offset. The descent pushes every node it passes so that the following rows can be
    /// reached in order without parent links.
    /// </summary>
    public IDataRow[] GetDisplayRange(ref int offset, int height)
    {
      //If any argument is bad, return an empty array.
      if (RootNode == null || height < 0)
        return new IDataRow[0];

      //Create a stack to store the path taken down the tree
      Stack PathFromRoot = new Stack();
      Node CurrentNode = RootNode;
      int CurrentLoc = 0, cmpval;
      Node TopRow = null;

      //find the top row - add all parents to the stack
      while (CurrentNode != null)
      {
        // LeftTot is the absolute top of CurrentNode and EndLeft its bottom. A row with
        // GroupedHeight 0 has an empty span here, so it is never chosen as the top row.
        int LeftTot = CurrentLoc + (CurrentNode.Left != null ? CurrentNode.Left.TotalHeight : 0);
        int EndLeft = LeftTot + CurrentNode.Item.GroupedHeight;
        if (offset >= LeftTot && offset < EndLeft)
        {
          CurrentLoc = LeftTot;
          TopRow = CurrentNode;
          break;
        }
        else if (offset < LeftTot)
        {
          PathFromRoot.Push(CurrentNode);
          CurrentNode = CurrentNode.Left;
        }
        else
        {
          // Nodes passed on a right turn are pushed too. The climb below pops past them, because
          // the node it comes from is their Right.
          PathFromRoot.Push(CurrentNode);
          CurrentLoc += CurrentNode.Item.GroupedHeight + (CurrentNode.Left != null ? CurrentNode.Left.TotalHeight : 0);
          CurrentNode = CurrentNode.Right;
        }
      }

      //We have searched through the whole tree, certainly nothing to return.
      if (TopRow == null)
        return new IDataRow[0];

      ArrayList IDataRows = new ArrayList();
      CurrentNode = TopRow;
      // This is zero or negative. Example: a top row spanning 20 to 40 with offset 25 gives -5, so
      // after that row is added only its visible 15 pixels count toward height.
      int pheight = CurrentLoc - offset;

      // Snaps the caller's offset to the top of the first returned row, which is 20 in the example
      // above.
      offset = CurrentLoc;

      // Rows are collected until the requested height is covered or the in-order walk runs out of
      // nodes.
      while (pheight < height && CurrentNode != null)
      {
        pheight += CurrentNode.Item.GroupedHeight;

        // Rows hidden by a collapsed group have zero height. They are stepped over but not
        // returned.
        if (CurrentNode.Item.GroupedHeight > 0)
        {
          IDataRows.Add(CurrentNode.Item);
        }

        //traverse to next node
        if (CurrentNode.Right != null)
        {
          // The current node is pushed before the step into its right subtree, so the later climb
          // can pop it again as a node that is already done.
          PathFromRoot.Push(CurrentNode);
          CurrentNode = CurrentNode.Right;
          while (CurrentNode.Left != null)
          {
            PathFromRoot.Push(CurrentNode);
            CurrentNode = CurrentNode.Left;
          }
        }
        else
        {
          // Climbs past every ancestor whose right subtree was just finished. The next node popped
          // is the next row in order, or nothing is left.
          while (PathFromRoot.Count > 0 && CurrentNode == ((Node)(PathFromRoot.Peek())).Right)
            CurrentNode = (Node)PathFromRoot.Pop();
          //even though this is an else, since peek can be null need this to make sure that we don't have problems calling pop
          if (PathFromRoot.Count > 0)
            CurrentNode = (Node)PathFromRoot.Pop();
          else
            CurrentNode = null;
        }
      }

      return (IDataRow[])IDataRows.ToArray(typeof(IDataRow));
    }

    /// <summary>
    /// Returns the leftmost row, or null when the tree is empty.
    /// </summary>
    public IDataRow GetFirstItem()
    {
      if (RootNode == null)
        return null;
      Node n = RootNode;
      while (n.Left != null)
        n = n.Left;
      return n.Item;
    }

    /// <summary>
    /// Returns the rightmost row, or null when the tree is empty.
    /// </summary>
    public IDataRow GetLastItem()
    {
      if (RootNode == null)
        return null;
      Node n = RootNode;
      while (n.Right != null)
        n = n.Right;
      return n.Item;
    }

    //Assumes that row1 and row2 belong to this treeset.
    //Will return only the contained row if just one row argument belongs to the treeset.
    //Will handle nulls like a champ.
    public IDataRow[] GetItemsBetween(IDataRow row1, IDataRow row2)
    {
      if (row1 == null && row2 == null)
        return new IDataRow[0];

      if (row1 == null && row2 != null)
      {
        if (!Contains(row2))
          return new IDataRow[0];
        else
          return new IDataRow[] { row2 };
      }

      if (row1 != null && row2 == null)
      {
        if (!Contains(row1))
          return new IDataRow[0];
        else
          return new IDataRow[] { row1 };
      }

      // Each Contains call is a separate search from the root. When only one endpoint is stored,
      // that row alone is returned.
      if (!Contains(row1) && !Contains(row2))
        return new IDataRow[0];

      if (!Contains(row1) && Contains(row2))
        return new IDataRow[] { row2 };

      if (Contains(row1) && !Contains(row2))
        return new IDataRow[] { row1 };

      // The endpoints may come in either order. The smaller one becomes the start and the larger
      // one the end.
      int cmp = CompareItems(row1, row2);

      //if the rows are the same, return just one row
      if (cmp == 0)
        return new IDataRow[] { row1 };

      IDataRow row;
      IDataRow rowlast;
      if (cmp > 0)
      {
        row = row2;
        rowlast = row1;
      }
      else
      {
        row = row1;
        rowlast = row2;
      }

      // Descends to the start row. Only nodes where the search turns left are pushed, because
      // those are the ancestors that come after the start row in order.
      Node CurrentNode = RootNode;
      Stack PathFromRoot = new Stack();
      int cmpval;

      while (CurrentNode != null)
      {
        cmpval = CompareItems(row, CurrentNode.Item);
        if (cmpval == 0)
          break;
        else if (cmpval < 0)
        {
          PathFromRoot.Push(CurrentNode);
          CurrentNode = CurrentNode.Left;
        }
        else
          CurrentNode = CurrentNode.Right;
      }

      //Have found top row, now need to traverse tree until the bottom row.
      ArrayList IDataRows = new ArrayList();
      // Walks forward in order until the end row, which is included, is reached.
      while (CurrentNode != null)
      {
        // With grouping active, a row is listed only if its body is visible. A non-starter needs a
        // nonzero GroupedHeight. A group starter needs more height than its own header rows,
        // (Levels - StartsGroup) * GroupRowHeight; example: 3 levels, StartsGroup 1,
        // GroupRowHeight 20 give 40 of headers, so the row is listed only above 40.
        if (mGrouping.IsEmpty)
          IDataRows.Add(CurrentNode.Item);
        else if ((CurrentNode.Item.StartsGroup == -1 && CurrentNode.Item.GroupedHeight > 0) ||
                 (CurrentNode.Item.StartsGroup >= 0 &&
                 CurrentNode.Item.GroupedHeight > ((mGrouping.Levels - CurrentNode.Item.StartsGroup) * mGrouping.GroupRowHeight)))
          IDataRows.Add(CurrentNode.Item);

        if (CompareItems(rowlast, CurrentNode.Item) == 0)
          break;

        // With no right subtree, the next row is the nearest pending left-turn ancestor.
        if (CurrentNode.Right == null)
          CurrentNode = (Node)PathFromRoot.Pop();
        else
        {
          CurrentNode = CurrentNode.Right;
          while (CurrentNode.Left != null)
          {
            PathFromRoot.Push(CurrentNode);
            CurrentNode = CurrentNode.Left;
          }
        }
      }

      return (IDataRow[])IDataRows.ToArray(typeof(IDataRow));
    }

    /// <summary>
    /// Like the internal successor search, but it skips rows whose body a collapsed group hides.
    /// </summary>
    public IDataRow GetNextDisplayItem(IDataRow row)
    {
      return GetNextItem(row, true);
    }

    /// <summary>
    /// The backward counterpart of GetNextDisplayItem, with the same rule for skipping hidden rows.
    /// </summary>
    public IDataRow GetPreviousDisplayItem(IDataRow row)
    {
      return GetPreviousItem(row, true);
    }

    /// <summary>
    /// Prints the TreeSet
    /// </summary>
    public override string ToString()
    {
      if (RootNode == null)
        return "<empty>";

      // The visited table is cleared before and after printing, so no earlier print can leave
      // RowIds that would cause a false failure.
      visited.Clear();
      string str = PrintNode(RootNode);
      visited.Clear();

      return str;
    }

    public string ToStringWithHeight()
    {
      if (RootNode == null)
        return "<empty>";

      visited.Clear();
      string str = PrintNodeWithHeight(RootNode);
      visited.Clear();

      return str;
    }

    /// <summary>
    /// Prints one line per node in preorder: the row with its color, then the left and right
    /// children with their colors, then the parent in brackets, with "*" for a missing link. A
    /// RowId seen twice throws, which shows up a node reachable along two paths.
    /// </summary>
    private string PrintNode(Node n)
    {
      if (visited.ContainsKey(n.Item.RowId))
        throw new ApplicationException("TreeSet is broken.");

      visited.Add(n.Item.RowId, n.Item.RowId);

      string n1 = n.Item.ToString();
      string c1 = n.Color == NodeColor.Red ? "R" : "B";
      string n2 = n.Left != null ? n.Left.Item.ToString() : "*";
      string c2 = " ";
      string n3 = n.Right != null ? n.Right.Item.ToString() : "*";
      string c3 = " ";
      string p1 = n.Parent != null ? n.Parent.Item.ToString() : "*";

      if (n.Left != null)
        c2 = n.Left.Color == NodeColor.Red ? "R" : "B";
      if (n.Right != null)
        c3 = n.Right.Color == NodeColor.Red ? "R" : "B";

      string str = string.Format(
        "{0,4}{1}   -   {2,4}{3}   -   {4,4}{5}   [ {6} ]\r\n",
        n1, c1,
        n2, c2,
        n3, c3,
        p1);

      if (n.Left != null)
        str = str + PrintNode(n.Left);
      if (n.Right != null)
        str = str + PrintNode(n.Right);

      return str;
    }

    /// <summary>
    /// Same as PrintNode, plus the TotalHeight of the node and of each of its children.
    /// </summary>
    private string PrintNodeWithHeight(Node n)
    {
      if (visited.ContainsKey(n.Item.RowId))
        throw new ApplicationException("TreeSet is broken.");

      visited.Add(n.Item.RowId, n.Item.RowId);

      string n1 = n.Item.ToString();
      string c1 = n.Color == NodeColor.Red ? "R" : "B";
      string h1 = n.TotalHeight.ToString();
      string n2 = n.Left != null ? n.Left.Item.ToString() : "*";
      string c2 = " ";
      string h2 = n.Left != null ? n.Left.TotalHeight.ToString() : "";
      string n3 = n.Right != null ? n.Right.Item.ToString() : "*";
      string c3 = " ";
      string h3 = n.Right != null ? n.Right.TotalHeight.ToString() : "";
      string p1 = n.Parent != null ? n.Parent.Item.ToString() : "*";

      if (n.Left != null)
        c2 = n.Left.Color == NodeColor.Red ? "R" : "B";
      if (n.Right != null)
        c3 = n.Right.Color == NodeColor.Red ? "R" : "B";

      string str = string.Format(
        "{0,4}{1} ({7,5})  -   {2,4}{3} ({8,5})   -   {4,4}{5} ({9,5})   [ {6} ]\r\n",
        n1, c1,
        n2, c2,
        n3, c3,
        p1,
        h1, h2, h3);

      if (n.Left != null)
        str = str + PrintNodeWithHeight(n.Left);
      if (n.Right != null)
        str = str + PrintNodeWithHeight(n.Right);

      return str;
    }

    /// <summary>
    /// Maps a pixel offset to the zero-based index of the row drawn there. retloc counts the nodes
    /// passed on the left. Example: the root has a left Count of 3, a left total of 60 and
    /// GroupedHeight 20; height 70 falls in 60 to 80, so the result is 3.
    /// </summary>
    public int GetIndexAtHeight(int height)
    {
      // height equal to the total passes this check, but no row span contains it, so the throw at
      // the end of the method is reached.
      if (RootNode == null || height < 0 || height > RootNode.TotalHeight)
        throw new ArgumentException("Height is out of range of the values in the collection.");

      Node n = RootNode;
      int nodeloc = 0, retloc = 0;

      while (n != null)
      {
        int leftend = nodeloc + (n.Left != null ? n.Left.TotalHeight : 0);
        int nodeend = leftend + n.Item.GroupedHeight;

        if (height >= leftend && height < nodeend)
          return retloc + (n.Left != null ? n.Left.Count : 0);
        else if (height < leftend)
          n = n.Left;
        else
        {
          // Going right skips this node and its left subtree, both in pixels and in index count.
          nodeloc += n.Item.GroupedHeight + (n.Left != null ? n.Left.TotalHeight : 0);
          retloc += 1 + (n.Left != null ? n.Left.Count : 0);
          n = n.Right;
        }
      }

      throw new ArgumentException("Height is out of range of the values in the collection.");
    }

    /// <summary>
    /// Same descent as GetIndexAtHeight, but it returns the row instead of its index.
    /// </summary>
    public IDataRow GetItemAtHeight(int height)
    {
      if (RootNode == null || height < 0 || height > RootNode.TotalHeight)
        throw new ArgumentException("Height is out of range of the values in the collection.");

      Node n = RootNode;
      int nodeloc = 0;

      while (n != null)
      {
        int leftend = nodeloc + (n.Left != null ? n.Left.TotalHeight : 0);
        int nodeend = leftend + n.Item.GroupedHeight;

        if (height >= leftend && height < nodeend)
          return n.Item;
        else if (height < leftend)
          n = n.Left;
        else
        {
          nodeloc += n.Item.GroupedHeight + (n.Left != null ? n.Left.TotalHeight : 0);
          n = n.Right;
        }
      }

      throw new ArgumentException("Height is out of range of the values in the collection.");
    }

    /// <summary>
    /// The total display height of all rows, which is 0 for an empty tree.
    /// </summary>
    public int Height
    {
      get
      {
        if (RootNode == null)
          return 0;
        return RootNode.TotalHeight;
      }
    }

    /// <summary>
    /// groupcomp rates every row of the wanted group equal to grouprow. On a match the descent
    /// still goes left, pushing only the matching nodes, so the last one pushed is the first row of
    /// the group. Returns null when no row matches. Otherwise the result holds the rows, their
    /// start height and their summed GroupedHeight.
    /// </summary>
    public GroupRowInfo GetGroupRows(IComparer groupcomp, IDataRow grouprow)
    {
      Stack pathfromroot = new Stack();
      Node cur = RootNode;
      int height = 0;

      while (cur != null)
      {
        int cmpval = CompareItems(groupcomp, grouprow, cur.Item);
        if (cmpval == 0)
        {
          pathfromroot.Push(cur);
          cur = cur.Left;
        }
        else if (cmpval < 0)
          cur = cur.Left;
        else
        {
          // This start height adds GroupedHeight, so rows count the way they are drawn.
          height += cur.Item.GroupedHeight + (cur.Left != null ? cur.Left.TotalHeight : 0);
          cur = cur.Right;
        }
      }

      if (pathfromroot.Count == 0)
        return null;

      ArrayList rows = new ArrayList();

      int first = height;
      int count = 0;

      // Starts at the group's first row. Because the group's rows are next to each other in order,
      // popping only matching ancestors is enough to walk through all of them.
      cur = pathfromroot.Pop() as Node;
      while (cur != null)
      {
        // Stops at the first row after the group.
        if (CompareItems(groupcomp, grouprow, cur.Item) != 0)
          break;

        rows.Add(cur.Item);
        // count is in pixels, the summed GroupedHeight of the group's rows, not a number of rows.
        count += cur.Item.GroupedHeight;

        if (cur.Right != null)
        {
          cur = cur.Right;
          while (cur.Left != null)
          {
            pathfromroot.Push(cur);
            cur = cur.Left;
          }
        }
        else if (pathfromroot.Count != 0)
          cur = pathfromroot.Pop() as Node;
        else
          cur = null;
      }

      return new GroupRowInfo((IDataRow[])rows.ToArray(typeof(IDataRow)), first, count);
    }

    /// <summary>
    /// Finds row, then steps backward in order while the previous row has the same group id at this
    /// level, and returns the earliest one. Only right-turn ancestors are pushed, because those
    /// come before row in order. Returns null if row is not stored.
    /// </summary>
    public IDataRow GetRowStaringGroup(IDataRow row, int level)
    {
      Stack pathfromroot = new Stack();
      Node cur = RootNode;
      while (cur != null)
      {
        int cmpval = CompareRows(row, cur.Item);
        if (cmpval == 0)
          break;
        else if (cmpval < 0)
          cur = cur.Left;
        else
        {
          pathfromroot.Push(cur);
          cur = cur.Right;
        }
      }

      if (cur == null)
        return null;

      Node groupstart = cur;
      GroupId curgroup = mGrouping.GetGroupLevelId(cur.Item, level);

      while (cur != null && mGrouping.ComapreRowToId(curgroup, cur.Item) == 0)
      {
        groupstart = cur;
        if (cur.Left == null)
        {
          if (pathfromroot.Count > 0)
            cur = (Node)(pathfromroot.Pop());
          else
            break;
        }
        else
        {
          // The previous row is the rightmost node of the left subtree. Nodes passed on the way
          // are pushed as later candidates.
          for (cur = cur.Left; cur.Right != null; cur = cur.Right)
            pathfromroot.Push(cur);
        }
      }

      return groupstart.Item;
    }

    /// <summary>
    /// Collects rows from row forward while they stay in the same group at this level. Rows of the
    /// group that come before row are not included, and an unknown row gives an empty array.
    /// </summary>
    public IDataRow[] GetGroupRows(IDataRow row, int level)
    {
      ArrayList rows = new ArrayList();
      GroupId idstart = mGrouping.GetGroupLevelId(row, level);
      Stack pathfromroot = new Stack();
      Node cur = RootNode;

      while (cur != null)
      {
        int cmpval = CompareItems(row, cur.Item);
        if (cmpval == 0)
          break;
        else if (cmpval < 0)
        {
          pathfromroot.Push(cur);
          cur = cur.Left;
        }
        else
          cur = cur.Right;
      }

      if (cur == null)
        return new IDataRow[] { };

      for (; cur != null && mGrouping.ComapreRowToId(idstart, cur.Item) == 0; )
      {
        rows.Add(cur.Item);
        if (cur.Right != null)
          for (cur = cur.Right; cur.Left != null; cur = cur.Left)
            pathfromroot.Push(cur);
        else if (pathfromroot.Count > 0)
          cur = (Node)(pathfromroot.Pop());
        else
          break;
      }

      return (IDataRow[])rows.ToArray(typeof(IDataRow));
    }

    /// <summary>
    /// Marks the group collapsed, then shrinks each of its rows in order. topath holds the
    /// left-turn ancestors, which come next in order. fixheights holds every node on the path, so
    /// each height change can travel up to the root.
    /// </summary>
    public void CollapseGroup(IDataRow row, int level)
    {
      row = GetRowStaringGroup(row, level);
      // Takes the group id from the group's first row, which GetRowStaringGroup returned.
      GroupId gid = mGrouping.GetGroupLevelId(row, level);
      mGrouping.SetCollapsed(gid);

      Stack topath = new Stack();
      Stack fixheights = new Stack();
      Node cur = RootNode;

      while (cur != null)
      {
        int cmpval = CompareRows(row, cur.Item);
        if (cmpval == 0)
          break;
        else if (cmpval < 0)
        {
          topath.Push(cur);
          fixheights.Push(new FixNode(cur));
          cur = cur.Left;
        }
        else
        {
          fixheights.Push(new FixNode(cur));
          cur = cur.Right;
        }
      }

      if (cur == null)
        return;

      for (; cur != null && mGrouping.ComapreRowToId(gid, cur.Item) == 0; )
      {
        //update this node by subtracting off height
        int diff = ShrinkNode(cur.Item, gid);

        //update the rest of the tree
        cur.TotalHeight -= diff;
        // The node's own total is changed at once. The same change is added to its parent's
        // pending entry, to be applied when FixNodes reaches that parent.
        if (fixheights.Count > 0 && fixheights.Peek() != null)
          ((FixNode)fixheights.Peek()).Adj -= diff;

        if (cur.Right != null)
        {
          // The current node becomes an entry before the step right, so changes in its right
          // subtree flow into it.
          fixheights.Push(new FixNode(cur));
          for (cur = cur.Right; cur.Left != null; cur = cur.Left)
          {
            topath.Push(cur);
            fixheights.Push(new FixNode(cur));
          }
        }
        else if (topath.Count > 0)
        {
          cur = (Node)topath.Pop();
          // Moving up to an ancestor: all pending changes between the old node and that ancestor
          // are applied, the ancestor included, before the ancestor itself is shrunk.
          FixNodes(fixheights, cur);
        }
        else
        {
          FixNodes(fixheights, cur);
          break;
        }
      }
      // Applies whatever is still pending, up to and including the root.
      FixNodes(fixheights, cur);
    }

    /// <summary>
    /// Pops entries, adds each Adj to its node and passes it to the entry below, up to and
    /// including topnode, or the root when topnode is null. Example: entries root(0), A(0), B(-30)
    /// with topnode A: B drops by 30, A receives -30 and drops by 30, and root's Adj becomes -30
    /// and stays pending.
    /// </summary>
    private void FixNodes(Stack fixstack, Node topnode)
    {
      if (fixstack.Count > 0)
      {
        FixNode fix = (FixNode)fixstack.Pop();
        Node stopat = topnode != null ? topnode : RootNode;
        while (fix != null && fix.Node != stopat)
        {
          fix.Node.TotalHeight += fix.Adj;
          if (fixstack.Count > 0 && fixstack.Peek() != null)
            ((FixNode)fixstack.Peek()).Adj += fix.Adj;
          if (fixstack.Count > 0)
            fix = (FixNode)fixstack.Pop();
          else
            fix = null;
        }
        if (fix != null)
        {
          fix.Node.TotalHeight += fix.Adj;
          if (fixstack.Count > 0 && fixstack.Peek() != null)
            ((FixNode)fixstack.Peek()).Adj += fix.Adj;
        }
      }
    }

    /// <summary>
    /// Returns how far the row's GroupedHeight drops. A row that starts a group at or outside the
    /// collapsed level keeps one header row for each level from StartsGroup to the collapsed level.
    /// Example: GroupRowHeight 20, level 1, StartsGroup 0 gives 40. Every other row becomes 0.
    /// </summary>
    private int ShrinkNode(IDataRow item, GroupId grouplevel)
    {
      if (item.GroupedHeight == 0)
        return 0;
      int oldheight = item.GroupedHeight;
      int diff;
      if (item.StartsGroup >= 0 && item.StartsGroup <= grouplevel.Level)
      {
        item.GroupedHeight = mGrouping.GroupRowHeight * (grouplevel.Level - item.StartsGroup + 1);
        diff = oldheight - item.GroupedHeight;
      }
      else
      {
        item.GroupedHeight = 0;
        diff = oldheight - item.GroupedHeight;
      }
      return diff;
    }

    /// <summary>
    /// Adds height on top of what ShrinkNode left. Starting one level inside the expanded level, a
    /// starter gains a header row for each level it starts, up to and including the first collapsed
    /// level, and gains its body only if no deeper level is collapsed. Example: 3 levels,
    /// StartsGroup 0, GroupRowHeight 20, Height 18, expanding level 0 from 20: 20 + 20 + 20 + 18 =
    /// 78, a difference of 58.
    /// </summary>
    private int GrowNode(IDataRow item, GroupId grouplevel)
    {
      int oldheight = item.GroupedHeight;
      int diff = 0;
      if (item.StartsGroup >= 0)
      {
        bool foundcollapsed = false;
        for (int i = grouplevel.Level + 1; i < mGrouping.Levels; i++)
        {
          if (i >= item.StartsGroup)
            item.GroupedHeight += mGrouping.GroupRowHeight;
          if (mGrouping.IsCollapsed(mGrouping.GetGroupLevelId(item, i)))
          {
            foundcollapsed = true;
            break;
          }
        }
        if (!foundcollapsed)
          item.GroupedHeight += item.Height;
        diff = item.GroupedHeight - oldheight;
      }
      else
      {
        // A non-starter shows its whole Height only if no deeper group containing it is collapsed.
        // Otherwise its height stays unchanged and the difference is 0.
        bool foundcollapsed = false;
        for (int i = grouplevel.Level + 1; i < mGrouping.Levels; i++)
        {
          if (mGrouping.IsCollapsed(mGrouping.GetGroupLevelId(item, i)))
          {
            foundcollapsed = true;
            break;
          }
        }
        if (!foundcollapsed)
        {
          item.GroupedHeight = item.Height;
          diff = item.GroupedHeight - oldheight;
        }
      }

      return diff;
    }

    /// <summary>
    /// Mirrors CollapseGroup, but each row grows instead of shrinking. It returns before changing
    /// anything when the row is not stored.
    /// </summary>
    public void ExpandGroup(IDataRow row, int level)
    {
      row = GetRowStaringGroup(row, level);
      if (row == null)
        return;
      GroupId gid = mGrouping.GetGroupLevelId(row, level);
      mGrouping.SetExpanded(gid);

      Stack topath = new Stack();
      Stack fixheights = new Stack();
      Node cur = RootNode;

      while (cur != null)
      {
        int cmpval = CompareRows(row, cur.Item);
        if (cmpval == 0)
          break;
        else if (cmpval < 0)
        {
          topath.Push(cur);
          fixheights.Push(new FixNode(cur));
          cur = cur.Left;
        }
        else
        {
          fixheights.Push(new FixNode(cur));
          cur = cur.Right;
        }
      }

      if (cur == null)
        return;

      for (; cur != null && mGrouping.ComapreRowToId(gid, cur.Item) == 0; )
      {
        //update this node by adding height
        int diff = GrowNode(cur.Item, gid);

        //update the rest of the tree
        cur.TotalHeight += diff;
        if (fixheights.Count > 0 && fixheights.Peek() != null)
          ((FixNode)fixheights.Peek()).Adj += diff;

        if (cur.Right != null)
        {
          fixheights.Push(new FixNode(cur));
          for (cur = cur.Right; cur.Left != null; cur = cur.Left)
          {
            topath.Push(cur);
            fixheights.Push(new FixNode(cur));
          }
        }
        else if (topath.Count > 0)
        {
          cur = (Node)topath.Pop();
          FixNodes(fixheights, cur);
        }
        else
        {
          FixNodes(fixheights, cur);
          break;
        }
      }
      FixNodes(fixheights, cur);
    }

    //Returns 0 if no IComparer is specified
    private int CompareItems(IDataRow item1, IDataRow item2)
    {
      return CompareItems(mItemComparer, item1, item2);
    }

    /// <summary>
    /// With a null comparer, the assert fails in debug builds, because the string literal is never
    /// null, and the result is 0.
    /// </summary>
    private int CompareItems(IComparer comparer, IDataRow item1, IDataRow item2)
    {
      int retval = 0;
      if (comparer != null)
        retval = comparer.Compare(item1, item2);
      else
        Debug.Assert("Default comparer - IDataRow::CompareTo(Object obj)" == null, "Should not be using the default comparer here.");
      return retval;
    }
    #endregion

    #region TreeSetOperations

    /// <summary>
    /// Lifts node.Right (tmp) into node's place. node loses tmp's subtree and gains tmp's old left
    /// subtree. Example counts: node 7, tmp 5, tmp.Left 2 give node 7 - 5 + 2 = 4 and tmp 5 + 4 - 2
    /// = 7. The totals are computed after node.Right is relinked but before tmp.Left is, because
    /// the formulas read both values.
    /// </summary>
    private void RotateLeft(Node node)
    {
      Node tmp = node.Right;
      //p -> l
      node.Right = tmp.Left;

      //adjust counts
      node.Count = node.Count - tmp.Count + (node.Right != null ? node.Right.Count : 0);
      tmp.Count = tmp.Count + node.Count - (tmp.Left != null ? tmp.Left.Count : 0);

      //adjust heights
      node.TotalHeight = node.TotalHeight - tmp.TotalHeight + (node.Right != null ? node.Right.TotalHeight : 0);
      tmp.TotalHeight = tmp.TotalHeight + node.TotalHeight - (tmp.Left != null ? tmp.Left.TotalHeight : 0);

      //l -> p
      if (tmp.Left != null)
        tmp.Left.Parent = node;
      //l -> pprime
      if (tmp != null)
        tmp.Parent = node.Parent;
      //pprime -> l
      if (node.Parent != null)
      {
        // Puts tmp where node was under node's parent, or makes tmp the root when node was the
        // root.
        if (node == node.Parent.Left)
          node.Parent.Left = tmp;
        else
          node.Parent.Right = tmp;
      }
      else
        this.RootNode = tmp;
      //l -> p
      tmp.Left = node;
      //p -> l
      if (node != null)
        node.Parent = tmp;
    }

    /// <summary>
    /// Mirror of RotateLeft: lifts node.Left into node's place and updates counts and heights in
    /// the same order.
    /// </summary>
    private void RotateRight(Node node)
    {
      Node tmp = node.Left;
      //p -> l
      node.Left = tmp.Right;

      //adjust counts
      node.Count = node.Count - tmp.Count + (node.Left != null ? node.Left.Count : 0);
      tmp.Count = tmp.Count + node.Count - (tmp.Right != null ? tmp.Right.Count : 0);

      //adjust heights
      node.TotalHeight = node.TotalHeight - tmp.TotalHeight + (node.Left != null ? node.Left.TotalHeight : 0);
      tmp.TotalHeight = tmp.TotalHeight + node.TotalHeight - (tmp.Right != null ? tmp.Right.TotalHeight : 0);

      //l -> p
      if (tmp.Right != null)
        tmp.Right.Parent = node;
      //l -> pprime
      if (tmp != null)
        tmp.Parent = node.Parent;
      //pprime -> l
      if (node.Parent != null)
      {
        if (node == node.Parent.Right)
          node.Parent.Right = tmp;
        else
          node.Parent.Left = tmp;
      }
      else
        this.RootNode = tmp;
      //l -> p
      tmp.Right = node;
      //p -> l
      if (node != null)
        node.Parent = tmp;
    }

    /// <summary>
    /// Uses parent links to find the previous node: the rightmost node of the left subtree, or else
    /// the first ancestor reached from its right side. Returns null for the first row.
    /// </summary>
    private IDataRow GetPreviousItem(Node node)
    {
      Node n = node;
      if (n.Left != null)
      {
        for (n = n.Left; n.Right != null; n = n.Right)
          ;
      }
      else
      {
        Node p = n.Parent;
        while (p != null && p.Right != n)
        {
          n = p;
          p = n.Parent;
        }
        if (p != null && p.Right == n)
          n = p;
        else
          n = null;
      }

      if (n == null)
        return null;
      return n.Item;
    }

    /// <summary>
    /// Uses parent links to find the next node: the leftmost node of the right subtree, or else the
    /// first ancestor reached from its left side. Returns null for the last row.
    /// </summary>
    private IDataRow GetNextItem(Node node)
    {
      Node n = node;
      if (n.Right != null)
        for (n = n.Right; n.Left != null; n = n.Left)
          ;
      else
      {
        Node p = n.Parent;
        while (p != null && p.Left != n)
        {
          n = p;
          p = n.Parent;
        }
        if (p != null && p.Left == n)
          n = p;
        else
          n = null;
      }

      if (n == null)
        return null;
      return n.Item;
    }

    /// <summary>
    /// Finds row by comparison, keeping its left-turn ancestors, then steps to the next node in
    /// order. With displayitem set and grouping active, it keeps going past rows whose body is
    /// hidden. Returns null when row is not stored or nothing follows it.
    /// </summary>
    private IDataRow GetNextItem(IDataRow row, bool displayitem)
    {
      if (row == null || RootNode == null)
        return null;
      Node cur = RootNode;

      Stack pathfromroot = new Stack();

      while (cur != null)
      {
        int cmpval = CompareItems(row, cur.Item);
        if (cmpval == 0)
          break;
        else if (cmpval < 0)
        {
          pathfromroot.Push(cur);
          cur = cur.Left;
        }
        else
          cur = cur.Right;
      }

      if (cur == null)
        return null;

      for (; cur != null; )
      {
        // Without a right subtree, the next node is the nearest pending left-turn ancestor. When
        // none is left, row was the last one.
        if (cur.Right == null)
          if (pathfromroot.Count > 0)
            cur = (Node)pathfromroot.Pop();
          else
            return null;
        else
        {
          cur = cur.Right;
          while (cur.Left != null)
          {
            pathfromroot.Push(cur);
            cur = cur.Left;
          }
        }

        if (!displayitem || mGrouping.IsEmpty)
          return cur.Item;

        // Visibility rule: a non-starter needs nonzero height, and a group starter needs more than
        // its own header rows.
        if ((cur.Item.StartsGroup == -1 && cur.Item.GroupedHeight > 0) ||
            (cur.Item.StartsGroup >= 0 &&
            cur.Item.GroupedHeight > ((mGrouping.Levels - cur.Item.StartsGroup) * mGrouping.GroupRowHeight)))
          return cur.Item;
      }

      return null;
    }

    /// <summary>
    /// Mirror of GetNextItem: keeps right-turn ancestors and steps to the previous node, skipping
    /// hidden rows when displayitem is set.
    /// </summary>
    private IDataRow GetPreviousItem(IDataRow row, bool displayitem)
    {
      if (row == null || RootNode == null)
        return null;
      Node cur = RootNode;

      Stack pathfromroot = new Stack();

      while (cur != null)
      {
        int cmpval = CompareItems(row, cur.Item);

        if (cmpval == 0)
          break;
        else if (cmpval < 0)
          cur = cur.Left;
        else
        {
          pathfromroot.Push(cur);
          cur = cur.Right;
        }
      }

      if (cur == null)
        return null;

      for (; cur != null; )
      {
        if (cur.Left == null)
          if (pathfromroot.Count > 0)
            cur = (Node)pathfromroot.Pop();
          else
            return null;
        else
        {
          cur = cur.Left;
          while (cur.Right != null)
          {
            pathfromroot.Push(cur);
            cur = cur.Right;
          }
        }

        if (!displayitem || mGrouping.IsEmpty)
          return cur.Item;

        if ((cur.Item.StartsGroup == -1 && cur.Item.GroupedHeight > 0) ||
            (cur.Item.StartsGroup >= 0 &&
            cur.Item.GroupedHeight > ((mGrouping.Levels - cur.Item.StartsGroup) * mGrouping.GroupRowHeight)))
          return cur.Item;
      }

      return null;
    }

    #endregion

    #region IList Members

    /// <summary>
    /// Finds the row at a zero-based position using subtree counts. Example: with a root left Count
    /// of 3, index 3 is the root, and index 5 continues into the right subtree from position 4.
    /// Index equal to Count passes the range check and reaches the final throw.
    /// </summary>
    public IDataRow this[int index]
    {
      get
      {
        if (RootNode == null || index < 0 || index > RootNode.Count)
          throw new IndexOutOfRangeException("Index is out of range of the values in the collection.");

        Node n = RootNode;
        int nodeloc = 0;

        while (n != null)
        {
          int myloc = nodeloc + (n.Left != null ? n.Left.Count : 0);
          if (index == myloc)
            return n.Item;
          else if (index < myloc)
            n = n.Left;
          else
          {
            nodeloc += 1 + (n.Left != null ? n.Left.Count : 0);
            n = n.Right;
          }
        }

        throw new IndexOutOfRangeException("Index is out of range of the values in the collection.");
      }
    }

    public void RemoveAt(int index)
    {
    }

    /// <summary>
    /// Removes the row. If it started a group, the next row takes over its StartsGroup and its own
    /// display height is worked out again, unless that row is in another group that starts at the same or an outer
    /// level. The next row is found before removal because afterwards the row can no longer be
    /// located.
    /// </summary>
    public void Remove(IDataRow value)
    {
      IDataRow nextrow = null;
      if (!mGrouping.IsEmpty)
        nextrow = GetNextItem(value, false);
      RemoveItem(value);
      // The next row takes over only if it is in the same group, or if it starts a deeper level.
      // Example: the removed row had StartsGroup 0 and the next row had 2, so the next row now
      // starts at 0.
      if (!mGrouping.IsEmpty && value.StartsGroup >= 0 && nextrow != null)
      {
        GroupId gidthis = mGrouping.GetGroupId(value);
        GroupId gidthat = mGrouping.GetGroupId(nextrow);
        if (gidthis.Equals(gidthat) ||
            (!gidthis.Equals(gidthat) && value.StartsGroup < nextrow.StartsGroup))
        {
          int oldheight = nextrow.GroupedHeight;
          nextrow.StartsGroup = value.StartsGroup;
          // The height is recomputed only in RowGrouping mode. In other modes the difference
          // passed on is 0.
          if (mGrouping.GroupMode == GroupMode.RowGrouping)
            nextrow.GroupedHeight = this.ComputeGroupedHeight(nextrow);

          //recalculate the height
          AdjustNodeHeights(nextrow, nextrow.GroupedHeight - oldheight);
        }
      }
    }

    private void RemoveItem(IDataRow value)
    {
      if (value == null)
        return;

      Node cur = RootNode;
      // Records every ancestor of the row to be removed. Their counts and height totals are
      // corrected below.
      Stack fixpath = new Stack();
      while (cur != null)
      {
        int cmpval = CompareItems(value, cur.Item);
        if (cmpval == 0)
          break;
        else if (cmpval < 0)
        {
          fixpath.Push(cur);
          cur = cur.Left;
        }
        else
        {
          fixpath.Push(cur);
          cur = cur.Right;
        }
      }

      if (cur == null)
        return;

      //One item in the tree and we are removing it.
      //Clear the tree and return.
      if (cur == RootNode && RootNode.Count == 1)
      {
        Clear();
        return;
      }

      //Find the max of the left subtree
      if (cur.Left != null && cur.Right != null)
      {
        fixpath.Push(cur);
        Node node = cur.Left;
        while (node.Right != null)
        {
          fixpath.Push(node);
          node = node.Right;
        }
        IDataRow di = cur.Item;
        cur.Item = node.Item;
        node.Item = di;

        cur = node;
      }

      // While still linked, the node's total drops its own row's share, so the recomputation of
      // its ancestors below leaves the removed row out.
      cur.TotalHeight = ((cur.Left != null ? cur.Left.TotalHeight : 0) +
                         (cur.Right != null ? cur.Right.TotalHeight : 0));

      // A Stack enumerates from the last pushed to the first, so ancestors are recomputed from the
      // deepest up, and each one reads its child's corrected total.
      foreach (Node n in fixpath)
      {
        n.Count--;
        n.TotalHeight = (n.Item.GroupedHeight + (n.Left != null ? n.Left.TotalHeight : 0) +
                        (n.Right != null ? n.Right.TotalHeight : 0));
      }

      Node parent = cur.Parent;

      // The single remaining child, or null.
      Node child = cur.Left == null ? cur.Right : cur.Left;
      Node sibling = null;
      if (cur.Parent != null)
        sibling = (cur.Parent.Left == cur ? cur.Parent.Right : cur.Parent.Left);

      // A red node with at most one child has no children in a valid red-black tree, so it is
      // simply detached.
      if (cur.Color == NodeColor.Red)
      {
        if (cur.Parent != null && cur.Parent.Left == cur)
          cur.Parent.Left = null;
        else if (cur.Parent != null && cur.Parent.Right == cur)
          cur.Parent.Right = null;
        return;
      }
      else if (child != null && child.Color == NodeColor.Red)
      {
        if (cur.Parent != null && cur.Parent.Left == cur)
        {
          cur.Parent.Left = child;
          child.Parent = cur.Parent;
        }
        else if (cur.Parent != null && cur.Parent.Right == cur)
        {
          cur.Parent.Right = child;
          child.Parent = cur.Parent;
        }
        else
        {
          RootNode = child;
          child.Parent = null;
        }
        child.Color = NodeColor.Black;
        return;
      }

      // Removing a black leaf leaves its side one black short. leftchild records which side of
      // parent that is, for the rebalancing loop.
      bool leftchild = false;
      if (cur.Parent != null && cur.Parent.Left == cur)
      {
        leftchild = true;
        cur.Parent.Left = child;
      }
      else if (cur.Parent != null && cur.Parent.Right == cur)
      {
        leftchild = false;
        cur.Parent.Right = child;
      }

      // The usual delete fix-up, climbing from the short side. Each pass either fixes the
      // shortfall and returns, or moves it one level up.
      while (true)
      {
        if (parent == null)
          return;
        // A red sibling is rotated above parent, so the new sibling is black and the cases below
        // apply.
        if (sibling.Color == NodeColor.Red)
        {
          parent.Color = NodeColor.Red;
          sibling.Color = NodeColor.Black;

          if (leftchild)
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

        // Parent, sibling and both nephews are all black: painting the sibling red evens out this
        // level, and the shortfall moves up to parent.
        if (parent.Color == NodeColor.Black &&
            sibling.Color == NodeColor.Black)
        {
          if ((sibling.Right == null || sibling.Right.Color == NodeColor.Black) &&
              (sibling.Left == null || sibling.Left.Color == NodeColor.Black))
          {
            sibling.Color = NodeColor.Red;
            cur = parent;
            parent = cur.Parent;
            if (cur.Parent != null)
            {
              sibling = (cur.Parent.Left == cur ? cur.Parent.Right : cur.Parent.Left);
              leftchild = (cur.Parent.Left == cur);
            }
            continue;
          }
        }

        // Red parent with a black sibling and black nephews: swapping the two colors adds the
        // missing black on this side, which ends the fix-up.
        if (sibling.Color == NodeColor.Black)
        {
          if ((sibling.Left == null || sibling.Left.Color == NodeColor.Black) &&
            (sibling.Right == null || sibling.Right.Color == NodeColor.Black))
          {
            parent.Color = NodeColor.Black;
            sibling.Color = NodeColor.Red;
            return;
          }
        }

        // The shortfall is on the left and only the near nephew is red. Rotating the sibling right
        // makes the far nephew red, as the final case needs.
        if (sibling.Color == NodeColor.Black &&
            sibling.Left != null && sibling.Left.Color == NodeColor.Red &&
            (sibling.Right == null || sibling.Right.Color == NodeColor.Black) && leftchild)
        {
          Node gc = sibling.Left;
          RotateRight(sibling);
          sibling.Color = NodeColor.Red;
          gc.Color = NodeColor.Black;
          sibling = gc;
        }

        // The mirror of the previous case, for a shortfall on the right.
        if (sibling.Color == NodeColor.Black &&
            sibling.Right != null && sibling.Right.Color == NodeColor.Red)
          if ((sibling.Left == null || sibling.Left.Color == NodeColor.Black) && !leftchild)
          {
            Node gc = sibling.Right;
            RotateLeft(sibling);
            sibling.Color = NodeColor.Red;
            gc.Color = NodeColor.Black;
            sibling = gc;
          }

        // The far nephew is red: rotating parent and swapping colors, then painting the far nephew
        // black, restores every black height.
        if (sibling.Color == NodeColor.Black &&
            sibling.Right != null && sibling.Right.Color == NodeColor.Red && leftchild)
        {
          RotateLeft(parent);
          NodeColor tmpc = parent.Color;
          parent.Color = sibling.Color;
          sibling.Color = tmpc;
          sibling.Right.Color = NodeColor.Black;
          return;
        }

        // The mirrored final case, for a shortfall on the right with a red left nephew, is
        // finished after the loop.
        if (sibling.Color == NodeColor.Black && sibling.Left != null && sibling.Left.Color == NodeColor.Red && !leftchild)
          break;
      }

      //If we reach this point we need to rotate the sibling right.
      RotateRight(parent);
      NodeColor tmpc2 = parent.Color;
      parent.Color = sibling.Color;
      sibling.Color = tmpc2;
      sibling.Left.Color = NodeColor.Black;

      return;
    }

    public bool Contains(IDataRow value)
    {
      if (value == null)
        return false;

      if (RootNode == null)
        return false;

      Node n = RootNode;

      while (n != null)
      {
        int cmpval = CompareItems(value, n.Item);
        if (cmpval == 0)
          return true;
        else if (cmpval < 0)
          n = n.Left;
        else
          n = n.Right;
      }

      return false;
    }

    /// <summary>
    /// Returns the zero-based rank of value from subtree counts, or -1 if it is null or not stored.
    /// </summary>
    public int IndexOf(IDataRow value)
    {
      if (value == null)
        return -1;

      if (RootNode == null)
        return -1;

      Node n = RootNode;
      int nodeloc = 0;

      while (n != null)
      {
        int myloc = nodeloc + (n.Left != null ? n.Left.Count : 0);
        int cmpval = CompareItems(value, n.Item);
        if (cmpval == 0)
          return myloc;
        else if (cmpval < 0)
          n = n.Left;
        else
        {
          nodeloc += 1 + (n.Left != null ? n.Left.Count : 0);
          n = n.Right;
        }
      }

      return -1;
    }

    public int AddItem(IDataRow value)
    {
      if (value == null)
        throw new ArgumentException("Cannot add null values to the TreeSet.", "value");

      Node newnode = new Node(value);
      if (RootNode == null)
        RootNode = newnode;
      else
      {
        // Duplicates are rejected before the descent, because the descent below raises Count and
        // TotalHeight on each node it passes.
        if (Contains(value))
          throw new ArgumentException("Attempted to add duplicate value to TreeSet.");
        Node parent = RootNode;
        while (parent != null)
        {
          parent.Count++;
          // Every node on the way down gains the new row's starting height, which is its raw
          // Height.
          parent.TotalHeight += newnode.TotalHeight;
          int cmpval = CompareItems(newnode.Item, parent.Item);
          if (cmpval == 0)
            throw new ArgumentException("Attempted to add duplicate value to TreeSet.");
          else if (cmpval > 0)
          {
            if (parent.Right == null)
            {
              parent.Right = newnode;
              newnode.Parent = parent;
              parent = null;
            }
            else
              parent = parent.Right;
          }
          else
          {
            if (parent.Left == null)
            {
              parent.Left = newnode;
              newnode.Parent = parent;
              parent = null;
            }
            else
              parent = parent.Left;
          }
        }
      }

      // The usual insertion fix-up. With a red uncle, parent and uncle turn black and the
      // grandparent turns red, and the check repeats two levels up. With a black uncle, an inner
      // child is first rotated to the outer side, then the grandparent is rotated and recolored. A
      // red parent is never the black root, so a grandparent always exists here.
      Node topinserted = newnode;
      //Fix Red Black Invariants
      while (topinserted != RootNode && topinserted.Parent.Color == NodeColor.Red)
      {
        if (topinserted.Parent == topinserted.Parent.Parent.Left)
        {
          Node uncle = topinserted.Parent.Parent.Right;

          if (uncle != null && uncle.Color == NodeColor.Red)
          {
            topinserted.Parent.Color = NodeColor.Black;
            uncle.Color = NodeColor.Black;
            topinserted.Parent.Parent.Color = NodeColor.Red;
            topinserted = topinserted.Parent.Parent;
          }
          else
          {
            if (topinserted == topinserted.Parent.Right)
            {
              topinserted = topinserted.Parent;
              RotateLeft(topinserted);
            }
            topinserted.Parent.Color = NodeColor.Black;
            topinserted.Parent.Parent.Color = NodeColor.Red;
            RotateRight(topinserted.Parent.Parent);
          }
        }
        else
        {
          Node uncle = topinserted.Parent.Parent.Left;

          if (uncle != null && uncle.Color == NodeColor.Red)
          {
            topinserted.Parent.Color = NodeColor.Black;
            uncle.Color = NodeColor.Black;
            topinserted.Parent.Parent.Color = NodeColor.Red;
            topinserted = topinserted.Parent.Parent;
          }
          else
          {
            if (topinserted == topinserted.Parent.Left)
            {
              topinserted = topinserted.Parent;
              RotateRight(topinserted);
            }
            topinserted.Parent.Color = NodeColor.Black;
            topinserted.Parent.Parent.Color = NodeColor.Red;
            RotateLeft(topinserted.Parent.Parent);
          }
        }
      }

      RootNode.Color = NodeColor.Black;

      // The row's group fields are reset, so a row added again does not keep markers from an
      // earlier position.
      value.StartsGroup = -1;
      value.GroupedHeight = value.Height;

      // With grouping active, the new row is compared with the row before it to decide whether it
      // starts a group and at which level. The row after it is then updated to match.
      if (!mGrouping.IsEmpty)
      {
        IDataRow prevrow = GetPreviousItem(newnode);
        if (prevrow != null)
        {
          GroupId gidthis = mGrouping.GetGroupId(value);
          GroupId gidthat = mGrouping.GetGroupId(prevrow);

          // The new row starts a group at level Levels minus the Difference between its id and the
          // previous row's id.
          if (!gidthis.Equals(gidthat))
          {
            IDataRow nextrow = GetNextItem(newnode);
            if (nextrow != null)
            {
              GroupId gidthat2 = mGrouping.GetGroupId(nextrow);
              // The next row is in the new row's group, so it no longer starts one.
              if (gidthis.Equals(gidthat2))
              {
                nextrow.StartsGroup = -1;
                if (mGrouping.GroupMode == GroupMode.RowGrouping)
                {
                  int oldheight = nextrow.GroupedHeight;
                  nextrow.GroupedHeight = this.ComputeGroupedHeight(nextrow);
                  AdjustNodeHeights(nextrow, nextrow.GroupedHeight - oldheight);
                }
              }
              else
              {
                // The next row still starts a group, at a level measured against the new row
                // instead of against its old predecessor.
                nextrow.StartsGroup = mGrouping.Levels - gidthis.Difference(gidthat2);
                if (mGrouping.GroupMode == GroupMode.RowGrouping)
                {
                  int oldheight = nextrow.GroupedHeight;
                  nextrow.GroupedHeight = this.ComputeGroupedHeight(nextrow);
                  AdjustNodeHeights(nextrow, nextrow.GroupedHeight - oldheight);
                }
              }
            }

            value.StartsGroup = mGrouping.Levels - gidthat.Difference(gidthis);
            if (mGrouping.GroupMode == GroupMode.RowGrouping)
            {
              int oldheight = value.GroupedHeight;
              value.GroupedHeight = this.ComputeGroupedHeight(value);
              AdjustNodeHeights(value, value.GroupedHeight - oldheight);
            }
          }
          else
          {
            value.StartsGroup = -1;
            if (mGrouping.GroupMode == GroupMode.RowGrouping)
            {
              int oldheight = value.GroupedHeight;
              value.GroupedHeight = this.ComputeGroupedHeight(value);
              AdjustNodeHeights(value, value.GroupedHeight - oldheight);
            }
          }
        }
        else
        {
          value.StartsGroup = 0;
          if (mGrouping.GroupMode == GroupMode.RowGrouping)
          {
            int oldheight = value.GroupedHeight;
            value.GroupedHeight = this.ComputeGroupedHeight(value);
            AdjustNodeHeights(value, value.GroupedHeight - oldheight);
          }
          GroupId gidthis = mGrouping.GetGroupId(value);
          IDataRow nextrow = GetNextItem(newnode);
          if (nextrow != null)
          {
            GroupId gidthat = mGrouping.GetGroupId(nextrow);
            if (gidthis.Equals(gidthat))
            {
              nextrow.StartsGroup = -1;
              if (mGrouping.GroupMode == GroupMode.RowGrouping)
              {
                int oldheight = nextrow.GroupedHeight;
                nextrow.GroupedHeight = this.ComputeGroupedHeight(nextrow);
                AdjustNodeHeights(nextrow, nextrow.GroupedHeight - oldheight);
              }
            }
            else
            {
              nextrow.StartsGroup = mGrouping.Levels - gidthis.Difference(gidthat);
              if (mGrouping.GroupMode == GroupMode.RowGrouping)
              {
                int oldheight = nextrow.GroupedHeight;
                nextrow.GroupedHeight = this.ComputeGroupedHeight(nextrow);
                AdjustNodeHeights(nextrow, nextrow.GroupedHeight - oldheight);
              }
            }
          }
        }
      }

      // Always returns 0, not the row's position.
      return 0;
    }

    /// <summary>
    /// Builds the height from scratch: a header row for each level from StartsGroup inward,
    /// stopping after the first collapsed level, whose header is still counted. The body is added
    /// only if no level is collapsed. Example: 2 levels, StartsGroup 1, GroupRowHeight 20, Height
    /// 18, nothing collapsed: 20 + 18 = 38. With level 0 collapsed the result is 0.
    /// </summary>
    private int ComputeGroupedHeight(IDataRow item)
    {
      int expanded = 0;
      int height = 0;
      for (int i = 0; i < mGrouping.Levels; i++)
      {
        if (item.StartsGroup >= 0 && i >= item.StartsGroup)
          height += mGrouping.GroupRowHeight;

        GroupId gid = mGrouping.GetGroupLevelId(item, i);
        if (mGrouping.IsCollapsed(gid))
          break;
        expanded++;
      }
      if (expanded == mGrouping.Levels)
        height += item.Height;
      return height;
    }

    /// <summary>
    /// Adds hdiff to every node from the root down to item's node, the node included. These are
    /// exactly the subtrees that contain the row.
    /// </summary>
    private void AdjustNodeHeights(IDataRow item, int hdiff)
    {
      Node n = RootNode;
      while (n != null)
      {
        n.TotalHeight += hdiff;
        int cmpval = CompareItems(item, n.Item);
        if (cmpval == 0)
          break;
        else if (cmpval < 0)
          n = n.Left;
        else
          n = n.Right;
      }
    }

    public bool IsFixedSize
    {
      get { return false; }
    }

    #endregion

    #region ICollection Members

    public bool IsSynchronized
    {
      get { return false; }
    }

    public int Count
    {
      get
      {
        if (RootNode != null)
          return RootNode.Count;
        return 0;
      }
    }

    public void CopyTo(Array array, int index)
    {
    }

    public object SyncRoot
    {
      get { return null; }
    }

    #endregion

    #region IEnumerable Members

    /// <summary>
    /// Each call starts a fresh in-order walk from the current root.
    /// </summary>
    public IEnumerator GetEnumerator()
    {
      return new TreeSetEnumerator(RootNode);
    }

    #endregion

    #region IDisplayRowCollection

    public void ClearRows()
    {
      Clear();
    }

    public void AddRow(IDataRow row)
    {
      AddItem(row);
    }

    public void RemoveRow(IDataRow row)
    {
      Remove(row);
    }

    public bool ContainsRow(IDataRow row)
    {
      return Contains(row);
    }

    /// <summary>
    /// The explicit interface indexer forwards to the public index lookup.
    /// </summary>
    IDataRow IDisplayRowCollection.this[int index] { get { return this[index]; } }

    public int RowCount
    {
      get
      {
        if (RootNode != null)
          return RootNode.Count;
        return 0;
      }
    }

    public IDataRow[] ToArray()
    {
      return new IDataRow[] { };
    }

    public IComparer RowComparer
    {
      get { return mItemComparer; }
    }

    public IDataRow GetFirstRow()
    {
      return GetFirstItem();
    }

    public IDataRow GetLastRow()
    {
      return GetLastItem();
    }

    /// <summary>
    /// Copies the range into an array typed as IDataRow for the interface.
    /// </summary>
    public IDataRow[] GetRowsBetween(IDataRow row1, IDataRow row2)
    {
      DALLEDEX.T4Grid.GridData.SortedCollection.ITreeItem[] result = GetItemsBetween(row1, row2);
      IDataRow[] rows = new IDataRow[result.Length];
      for (int i = 0; i < result.Length; i++)
        rows[i] = result[i] as IDataRow;
      return rows;
    }

    public IDataRow GetNextRow(IDataRow row)
    {
      return GetNextDisplayItem(row);
    }

    public IDataRow GetPreviousRow(IDataRow row)
    {
      return GetPreviousDisplayItem(row);
    }

    public int TotalHeight
    {
      get { return Height; }
    }

    public int GetHeightToRow(IDataRow row)
    {
      return GetHeightToItem(row);
    }

    /// <summary>
    /// Passes offset by reference, so the caller gets back the snapped top of the first returned
    /// row.
    /// </summary>
    public IDataRow[] GetRowRange(ref int offset, int height)
    {
      DALLEDEX.T4Grid.GridData.SortedCollection.ITreeItem[] result = GetDisplayRange(ref offset, height);
      IDataRow[] rows = new IDataRow[result.Length];
      for (int i = 0; i < result.Length; i++)
        rows[i] = result[i] as IDataRow;
      return rows;
    }

    #endregion IDisplayRowCollection

  }
}
