using System;
using System.Windows.Forms;


namespace DALLEDEX.T4Chart.UserObjects
{
    /// <summary>
    /// A mouse event proxy delegates mouse events to multiple targets.
    /// </summary>
    class MouseEventProxy : IMouseHandler
    {
        /// <summary>
        /// Targets are called in array order, and each receives the same event args object.
        /// </summary>
        private IMouseHandler[] mTargets;


        /// <summary>
        /// Constructs a new event proxy for the specified targets.
        /// </summary>
        public MouseEventProxy(params IMouseHandler[] targets)
        {
            // The array is stored as given, not copied, so later changes to it by the caller
            // change which targets receive events.
            mTargets = targets; 
        }


        /// <summary>
        /// Delegates the call to each target listener in sequence.
        /// </summary>
        public void MouseMove(MouseEventArgs e)
        {
            // There is no exception handling, so a target that throws stops delivery to the
            // targets after it.
            foreach (var target in mTargets)
                target.MouseMove(e);
        }


        /// <summary>
        /// Delegates the call to each target listener in sequence.
        /// </summary>
        public void MouseDown(MouseEventArgs e)
        {
            foreach (var target in mTargets)
                target.MouseDown(e);
        }


        /// <summary>
        /// Delegates the call to each target listener in sequence.
        /// </summary>
        public void MouseUp(MouseEventArgs e)
        {
            foreach (var target in mTargets)
                target.MouseUp(e);
        }


        /// <summary>
        /// Delegates the call to each target listener in sequence.
        /// </summary>
        public void MouseLeave(EventArgs e)
        {
            foreach (var target in mTargets)
                target.MouseLeave(e);
        }


        /// <summary>
        /// Delegates the call to each target listener in sequence.
        /// </summary>
        public void Cancel()
        {
            foreach (var target in mTargets)
                target.Cancel();
        }
    }
}
