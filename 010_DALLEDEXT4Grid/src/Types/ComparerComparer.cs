/*
 * Adapts any IComparer<T> to the Comparer<T> base class, which also supplies the non-generic
 * IComparer, and forwards each Compare call unchanged.
 */
using System.Collections.Generic;
#nullable disable

namespace DALLEDEX.T4Grid.Types
{
    internal class ComparerComparer<T> : Comparer<T>
    {
        private readonly IComparer<T> mComp;
        public ComparerComparer(IComparer<T> comp)
        {
            mComp = comp;
        }

        public override int Compare(T x, T y)
        {
            return mComp.Compare(x, y);
        }
    }
}
