/*
 * Turns off and back on window repainting for a control through WM_SETREDRAW, so the two calls are
 * used as a pair around bulk changes.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace DALLEDEX.T4Grid.Types.Extensions
{
	public static class ControlExtensions
	{
		[DllImport("user32.dll")]
		public static extern int SendMessage(IntPtr hWnd, int wMsg, bool wParam, int lParam);

		private const int WM_SETREDRAW = 0x000B;

		public static void SuspendDrawing( this Control parent)
		{
			SendMessage(parent.Handle, WM_SETREDRAW, false, 0);
		}

		public static void ResumeDrawing( this Control parent)
		{
			SendMessage(parent.Handle, WM_SETREDRAW, true, 0);
			// Redrawing was off, so Refresh forces the control to repaint what changed meanwhile.
			parent.Refresh();
		}
	}
}
