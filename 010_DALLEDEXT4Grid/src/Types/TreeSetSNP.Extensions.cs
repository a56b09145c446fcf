using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace DALLEDEX.T4Grid.Types
{
    /// <summary>
    /// Extension searches over TreeSetSNP. They rely on each node's Count being the size of its
    /// subtree, so that positions can be worked out during a single walk from root to leaf.
    /// </summary>
    public static class TreeSetSNP
    {
        /// <summary>
        /// Gets the items from the tree whose values are within
        /// the specified range.
        /// </summary>
        /// <typeparam name="T">The type of the Item</typeparam>
        /// <param name="range">The range of values to return.</param>
        public static IEnumerable<T> GetRange<T>(this TreeSetSNP<T> tree, Range<T> range)
            where T : IComparable<T>
        {
            // Uses the default range type of the tree's own GetRange overload.
            return tree.GetRange(range.Start, range.End);
        }
        /// <summary>
        /// Gets the items from the tree whose values are within
        /// the specified range, using the specified range type.
        /// </summary>
        /// <typeparam name="T">The type of the Item</typeparam>
        /// <param name="range">The range of values to return.</param>
        /// <param name="rangetype">How the range bounds are applied.</param>
        public static IEnumerable<T> GetRange<T>(this TreeSetSNP<T> tree, Range<T> range, RangeType rangetype)
            where T : IComparable<T>
        {
            return tree.GetRange(range.Start, range.End, rangetype);
        }


        /// <summary>
        /// Locate the index of the item whose Item value is equal to 
        /// that of the provided value. If the exact value cannot be
        /// found then the nearest two Item values would be returned
        /// via the points out param.
        /// </summary>
        /// <typeparam name="T">The type of the enumeration</typeparam>
        /// <param name="value">The value to search for</param>
        /// <param name="points">The Item values. When the value is found an empty range is returned. When not found, the lesser and greater Item values between which the value should have existed.</param>
        /// <returns>Returns the index of the item containing the exact value, or the index of the nearest lesser item. If there is no lesser item a value of -1 is returned.</returns>
        public static int IndexOf<T>(this TreeSetSNP<T> tree, T value, out Range<T> points)
            where T : IComparable<T>
        {
            // An empty tree has no neighbours, so points is left as default rather than
            // Range<T>.Empty.
            if (tree.Root == null)
            {
                points = default(Range<T>);
                return -1;
            }

            var node = tree.Root;
            // This is the number of items ordered before the current subtree. It grows only when
            // the walk turns right.
            int indexOfCurrentNode = 0;
            TreeSetSNP<T>.Node<T> nodeWithLeftSubtree = null;        //Node with left subtree containing only nodes with true Item value less than the specified key
            int indexOfNodeWithLeftSubtree = 0;
            TreeSetSNP<T>.Node<T> nodeWithLeftAncestor = null; //Nearest ancestor with left subtree containing only nodes with true Item value less than the specified key
            while (node != null)
            {
                // This is the node's absolute position: the items before the subtree plus its own
                // left subtree. With 10, 20, 30 under root 20, the root is at 1.
                int indexOfCurentSubRoot = indexOfCurrentNode + (node.Left != null ? node.Left.Count : 0);

                int comparison = tree.Comparer.Compare(value, node.Item);

                if (comparison == 0)
                {
                    points = Range<T>.Empty;
                    return indexOfCurentSubRoot; //Exact match was found
                }
                else if (comparison < 0)
                {
                    // The most recent node where the walk turned left. It is the nearest greater
                    // item seen so far.
                    nodeWithLeftAncestor = node;
                    node = node.Left;
                }
                else
                {
                    // The most recent node where the walk turned right. It is the nearest lesser
                    // item seen so far.
                    nodeWithLeftSubtree = node;
                    indexOfNodeWithLeftSubtree = indexOfCurentSubRoot;
                    // Everything in this node's left subtree, plus the node itself, now lies
                    // before the search point.
                    indexOfCurrentNode += 1 + (node.Left != null ? node.Left.Count : 0);
                    node = node.Right;
                }
            }

            if (nodeWithLeftSubtree != null)
            {
                // There is no greater item, so the value is past the last item and both bounds are
                // the last item.
                if (nodeWithLeftAncestor == null)
                {
                    points = new Range<T>(nodeWithLeftSubtree.Item, nodeWithLeftSubtree.Item);
                    return indexOfNodeWithLeftSubtree; //The index of the item left of the value
                }
                else
                {
                    // Searching 25 in 10, 20, 30 gives points (20, 30) and returns 1.
                    points = new Range<T>(nodeWithLeftSubtree.Item, nodeWithLeftAncestor.Item);
                    return indexOfNodeWithLeftSubtree; //Not an exact item value.
                }
            }
            else
            {
                // There is no lesser item, so the value is before the first item. The leftmost
                // node is reported as both bounds and -1 is returned.
                node = tree.Root;
                while (node.Left != null)
                    node = node.Left;
                points = new Range<T>(node.Item, node.Item);

                return -1;
            }
        }

        /// <summary>
        /// Locate the index of the item in the TreeSetSNP whose value of Item is equal or closest to the key.
        /// </summary>
        /// <typeparam name="T">The type of the enumeration</typeparam>
        /// <typeparam name="TKey">The type of the key used in the comparison. The key must be comparable using the Comparer</typeparam>
        /// <param name="key">The value to search for.</param>
        /// <param name="boundingidxs">The bounding indexes. When the value is found an empty range is returned.</param>
        /// <returns>The index of the exact match, or the index of the nearest lesser item; -1 if there is none.</returns>
        public static int IndexOfOrNearest<T, TKey>(this TreeSetSNP<T> tree, TKey key, out Range<int> boundingidxs)
        {
            if (tree.Root == null)
            {
                boundingidxs = Range<int>.Empty;
                return -1;
            }

            // The key has a different type from T, so the comparison goes through the non-generic
            // IComparer. The tree's comparer must implement both interfaces, otherwise this method
            // throws.
            var comparer = tree.Comparer as IComparer;
            if (comparer == null)
            {
                Tracing.ErrorTrace("TreeSetSNP.IndexOf<TKey>(), In order to use this method, the TreeSetSNP must be constructed with an comparer that implements both IComparer<T> and IComparer.");
                throw new InvalidOperationException("ItemComparer must implement IComparer in order to locate items by key.");
            }

            var node = tree.Root;
            TreeSetSNP<T>.Node<T> nodeWithLeftSubtree = null;        //Node with left subtree containing only nodes with true Item value less than the specified key
            TreeSetSNP<T>.Node<T> nodeWithLeftAncestor = null; //Nearest ancestor with left subtree containing only nodes with true Item value less than the specified key
            // indexOfLeftNode holds the position of the nearest greater item, which is the last
            // node where the walk turned left.
            int indexOfCurrentNode = 0, indexOfNodeWithLeftSubtree = 0, indexOfLeftNode = 0;
            while (node != null)
            {
                int indexOfCurentSubRoot = indexOfCurrentNode + (node.Left != null ? node.Left.Count : 0);

                // The key is passed first, so a negative result means the key sorts before
                // node.Item.
                int comparison = comparer.Compare(key, node.Item);
                if (comparison == 0)
                {
                    boundingidxs = Range<int>.Empty;
                    return indexOfCurentSubRoot; //Exact match was found
                }
                else if (comparison < 0)
                {
                    nodeWithLeftAncestor = node;
                    // This must be recorded before moving left, because indexOfCurentSubRoot is
                    // computed for this node only.
                    indexOfLeftNode = indexOfCurentSubRoot;
                    node = node.Left;
                }
                else
                {
                    nodeWithLeftSubtree = node;
                    indexOfNodeWithLeftSubtree = indexOfCurentSubRoot;
                    indexOfCurrentNode += 1 + (node.Left != null ? node.Left.Count : 0);
                    node = node.Right;
                }
            }

            if (nodeWithLeftSubtree != null)
            {
                if (nodeWithLeftAncestor == null)
                {
                    // After the loop, indexOfCurrentNode is the count of items ordered before the
                    // key. Here that equals the tree's item count, because there is no greater
                    // item.
                    boundingidxs = new Range<int>(indexOfCurrentNode, indexOfCurrentNode);
                    return indexOfNodeWithLeftSubtree; //The index of the item left of the value, but it is not an exact value of the item.
                }
                else
                {
                    // The start bound is the count of items before the key, and the end bound is
                    // the position of the nearest greater item.
                    boundingidxs = new Range<int>(indexOfCurrentNode, indexOfLeftNode);
                    return indexOfNodeWithLeftSubtree; //Not an exact item value.
                }
            }
            else
            {
                // There is no lesser item, so the key sorts before index 0. Both bounds are 0 and
                // -1 is returned.
                boundingidxs = new Range<int>(0, 0);

                return -1;
            }
        }

        /// <summary>
        /// Locate the items in the TreeSetSNP whose value of Item is closest to the key.
        /// </summary>
        /// <typeparam name="T">The type of the enumeration</typeparam>
        /// <typeparam name="TKey">The type of the key used in the comparison. The key must be comparable using the Comparer</typeparam>
        /// <param name="key">The value to search for.</param>
        /// <param name="values">The Item values. When the value is found a range of that single value is returned. When not found, the lesser and greater Item values between which the value should have existed.</param>
        /// <returns><see langword="true"/> If an exact equality match with the specified value was found; otherwise <see langword="false"/></returns>
        public static bool TryFindNearestItems<T, TKey>(this TreeSetSNP<T> tree, TKey key, out Range<T> values)
            where T : IComparable<T>
        {
            // On an empty tree, values is default and false is returned, the same result as a
            // miss.
            if (tree.Root == null)
            {
                values = default(Range<T>);
                return false;
            }

            // This has the same requirement as IndexOfOrNearest: the comparer must also implement
            // IComparer so it can compare a TKey against a T.
            var comparer = tree.Comparer as IComparer;
            if (comparer == null)
            {
                Tracing.ErrorTrace("TreeSetSNP.TryFindNearestItems<T, TKey>(), In order to use this method, the TreeSetSNP must be constructed with an comparer that implements both IComparer<T> and IComparer.");
                throw new InvalidOperationException("ItemComparer must implement IComparer in order to locate items by key.");
            }

            var node = tree.Root;
            // nodeWithLeftSubtreeRight tracks the last node where the walk turned left, which is
            // the nearest greater item.
            TreeSetSNP<T>.Node<T> nodeWithLeftSubtree = null, nodeWithLeftSubtreeRight = null; //Node with left subtree containing only nodes with true Item value less than the specified key
            while (node != null)
            {
                int comparison = comparer.Compare(key, node.Item);
                if (comparison == 0)
                {
                    // On an exact hit, the range holds that single item. In IndexOf, an exact hit
                    // gives Range<T>.Empty instead.
                    values = new Range<T>(node.Item);
                    return true; //Exact match was found
                }
                else if (comparison < 0)
                {
                    nodeWithLeftSubtreeRight = node;
                    node = node.Left;
                }
                else
                {
                    nodeWithLeftSubtree = node;
                    node = node.Right;
                }
            }

            if (nodeWithLeftSubtree != null)
            {
                // There is no greater item, so the key is past the last item and the lesser item
                // serves as both bounds.
                if (nodeWithLeftSubtreeRight == null)
                {
                    values = new Range<T>(nodeWithLeftSubtree.Item, nodeWithLeftSubtree.Item); //Value preceding it in the traversal order.
                    return false;
                }
                else
                {
                    values = new Range<T>(nodeWithLeftSubtree.Item, nodeWithLeftSubtreeRight.Item);
                    return false; //Not an exact item value.
                }
            }
            else
            {
                // There is no lesser item, so the first item in order is reported as both bounds.
                node = tree.Root;
                while (node.Left != null)
                    node = node.Left;
                values = new Range<T>(node.Item, node.Item);

                return false;
            }
        }
    }
}
