using System;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using System.Security.Permissions;


namespace DALLEDEX.T4Chart.Controls
{
    /// <summary>
    /// ToolStrip that supports activation on mouse down for inactive parent forms.
    /// </summary>
    public class ToolStripEx : ToolStrip
    {
        private bool
            clickThrough = true;

        /// <summary>
        /// Gets or sets whether the control supports "click-through" activation.
        /// </summary>
        public bool ClickThrough { get { return this.clickThrough; } set { this.clickThrough = value; } }

        /// <summary>
        /// On an inactive form, the base handling answers WM_MOUSEACTIVATE with MA_ACTIVATEANDEAT,
        /// which activates the form but discards the click. Replacing the result with MA_ACTIVATE
        /// lets that first click also reach the button. This must run after base.WndProc, because
        /// it rewrites the base's result.
        /// </summary>
        protected override void WndProc(ref
            Message m)
        {
            base.WndProc(ref m);

            // Post-process WM_MOUSEACTIVATE.
            if (false != this.clickThrough && NativeConstants.WM_MOUSEACTIVATE == m.Msg
                && NativeConstants.MA_ACTIVATEANDEAT == (uint)m.Result)
            {
                m.Result = new IntPtr(NativeConstants.MA_ACTIVATE);
            }
        }
    }

    internal sealed class NativeConstants
    {
        /// <summary>Activates a window</summary>
        internal const UInt32 WM_MOUSEACTIVATE = 0x0021;

        /// <summary>Activates a window</summary>
        internal const UInt32 MA_ACTIVATE = 1;
        /// <summary>Activates and eats the message</summary>
        internal const UInt32 MA_ACTIVATEANDEAT = 2;
        /// <summary>Does not activate</summary>
        internal const UInt32 MA_NOACTIVATE = 3;
        /// <summary>Does not activate and eats the message</summary>
        internal const UInt32 MA_NOACTIVATEANDEAT = 4;

        private NativeConstants()
        { }
    }
}
