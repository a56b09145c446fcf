using System;
using System.Collections.Generic;

namespace DALLEDEX.T4Controls.SpreadMatrix
{
    /// <summary>
    /// Layout options updated event argument.
    /// </summary>
    public class LayoutOptionsUpdatedEventArgs : EventArgs
    {
        /// <summary>
        /// The list is kept as passed, not copied, so later changes by the caller show through
        /// Layouts.
        /// </summary>
        private readonly IList<MatrixLayoutOption> mLayouts;
        private readonly MatrixLayoutOption mActiveLayout;

        /// <summary>
        /// LayoutOptionsUpdatedEventArgs object initializer.
        /// </summary>
        internal LayoutOptionsUpdatedEventArgs(IList<MatrixLayoutOption> layouts, MatrixLayoutOption active)
        {
            mLayouts = layouts;
            mActiveLayout = active;
        }

        /// <summary>
        /// The layout options.
        /// </summary>
        public IList<MatrixLayoutOption> Layouts => mLayouts;

        /// <summary>
        /// The active layout option.
        /// </summary>
        public MatrixLayoutOption ActiveLayout => mActiveLayout;
    }
}
