/*
 * A Button subclass that draws itself through Drawing, tracking an idle, hover or pressed mode
 * from mouse events. Each mouse handler updates mButtonMode and calls Refresh, so the new look is
 * painted at once. OnPaint then passes that mode to Drawing.PaintFlatButton and can overlay the
 * close X in place of the text.
 */
using System;
using System.Drawing;
using System.Windows.Forms;


namespace DALLEDEX.T4Grid.Controls
{
	/// <summary>
	/// Custom flat button for tool windows.
	/// </summary>
	public class FlatButton : Button
	{
		public event EventHandler ButtonDown;

		/// <summary>
		/// Starts as ButtonMode.None, the idle look; only the mouse handlers change it.
		/// </summary>
		private ButtonMode mButtonMode;
		private bool mblnDrawCloseSymbol = false;

		//----------------------
		// FlatButton
		//----------------------
		public FlatButton()
		{
		}

		/// <summary>
		/// This setting, when turned on, will cause the button to draw an X instead of text
		/// </summary>
		public bool DrawCloseSymbol
		{
			get
			{
				return mblnDrawCloseSymbol;
			}
			set
			{
				mblnDrawCloseSymbol = value;
			}
		}

		//----------------------
		// OnMouseEnter
		//----------------------
		protected override void OnMouseEnter(EventArgs e)
		{
			this.mButtonMode = ButtonMode.ButtonHighlight;
			this.Refresh();
			return;
		}

		//----------------------
		// OnMouseLeave
		//----------------------
		protected override void OnMouseLeave(EventArgs e)
		{
			this.mButtonMode = ButtonMode.None;
			this.Refresh();
			return;
		}

		//----------------------
		// OnMouseDown
		//----------------------
		protected override void OnMouseDown(MouseEventArgs e)
		{
			// ButtonDown is raised only for presses inside the client area, and it fires before
			// base.OnMouseDown runs.
			if (this.ClientRectangle.Contains(e.X, e.Y))
			{
				this.mButtonMode = ButtonMode.ButtonDown;
				if (ButtonDown != null)
				{
					ButtonDown(this, new EventArgs());
				}
			}
			else
			{
				this.mButtonMode = ButtonMode.None;
			}
			this.Refresh();
			base.OnMouseDown(e);
		}

		//----------------------
		// OnMouseUp
		//----------------------
		protected override void OnMouseUp(MouseEventArgs e)
		{
			// On release the pointer may have left the button: inside, it returns to the hover
			// look; outside, to idle.
			if (this.ClientRectangle.Contains(e.X, e.Y))
			{
				this.mButtonMode = ButtonMode.ButtonHighlight;
			}
			else
			{
				this.mButtonMode = ButtonMode.None;
			}
			this.Refresh();
			base.OnMouseUp(e);
		}

		//----------------------
		// OnPaint
		//----------------------
		protected override void OnPaint(PaintEventArgs e)
		{
			if (!mblnDrawCloseSymbol)
			{
				Drawing.PaintFlatButton(e.Graphics, this.ClientRectangle, this.Font, this.Text, this.mButtonMode);
			}
			else
			{
				// Empty text draws the face without a label, so the X is not painted over text.
				Drawing.PaintFlatButton(e.Graphics, this.ClientRectangle, this.Font, "", this.mButtonMode);
				Drawing.PaintCloseSymbol(e.Graphics, this.ClientRectangle, this.Font, this.mButtonMode);
			}
		}
	}
}
