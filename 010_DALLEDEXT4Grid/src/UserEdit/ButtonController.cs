/*
 * Hooks a grid's mouse and cell-drawing events so that cells holding a ButtonValue are painted and
 * pressed through that value's ButtonEditor. A left press over a button cell calls SetMouseDown
 * and remembers that button. A later release reports SetMouseUp to the button under the pointer,
 * then clears the remembered one, even when the pointer has left it. Painting reads the live
 * pointer position and button state, so moves over button cells and leaving the grid trigger a
 * refresh. Dispose removes every handler the constructor added.
 */
using System;
using System.Windows.Forms;
using DALLEDEX.T4Grid.GridData;
using System.Drawing;

namespace DALLEDEX.T4Grid.UserEdit
{
	/// <summary>
	/// Provides mouse handling for how a <see cref="DALLEDEX.T4Grid.UserEdit.ButtonValue"/> 
	/// is drawn and interacted with.
	/// </summary>
	public class ButtonController : IDisposable
	{
		/// <summary>
		/// The <see cref="T4Grid"/> for which the <see cref="ButtonController"/>
		/// applies.
        /// </summary>
		private T4Grid mGrid = null;

		/// <summary>
		/// Value indicating the <see cref="DALLEDEX.T4Grid.UserEdit.ButtonValue"/> over 
		/// which the mouse was pressed.
		/// </summary>
		private ButtonValue mMouseDownButton = null;


		#region ButtonController Constructor

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="grid"></param>
		public ButtonController(T4Grid grid)
		{
			mGrid = grid;
			// With a null grid, no handlers are attached.
			if (mGrid != null)
			{
				mGrid.CustomDrawGridCell += new T4Grid.CustomDrawGridCellEventHandler(mGrid_CustomDrawGridCell);
				mGrid.MouseDown += new MouseEventHandler(mGrid_MouseDown);
				mGrid.MouseUp += new MouseEventHandler(mGrid_MouseUp);
				mGrid.MouseMove += new MouseEventHandler(mGrid_MouseMove);
				mGrid.MouseLeave += new EventHandler(mGrid_MouseLeave);
			}
		}
		#endregion

		#region Event Handlers 

		void mGrid_MouseLeave(object sender, EventArgs e)
		{
			// Painting polls the pointer, so a repaint on leave redraws buttons without hover
			// state.
			mGrid.Refresh();
		}

		void mGrid_MouseMove(object sender, MouseEventArgs e)
		{
			HitInfo hit = mGrid.ComputeHitInfo(e.X, e.Y);
			// Hits outside a data cell, or inside a group header, are ignored.
			if (hit.Column != null && hit.Row != null && hit.InGroupHeader == false)
			{
				if (hit.Row[hit.Column.DataIndex] is ButtonValue) {
					mGrid.Refresh();
				}
			}
		}

		void mGrid_MouseUp(object sender, MouseEventArgs e)
		{
			HitInfo hit = mGrid.ComputeHitInfo(e.X, e.Y);
			if (hit.Column != null && hit.Row != null && hit.InGroupHeader == false)
			{
				ButtonValue button = hit.Row[hit.Column.DataIndex] as ButtonValue;
				if (button != null) {
					if (e.Button == MouseButtons.Left) {
						// Only a left release is reported with its point. Any other button clears
						// the editor's mouse state.
						button.ButtonEditor.SetMouseUp(hit.Row, hit.Column, new Point(e.X, e.Y));
					}
					else {
						button.ButtonEditor.ClearMouseState();
					}
				}
			}
			
			// This runs whether or not the release landed on a cell. If it landed on the pressed
			// button, SetMouseUp is called first and ClearMouseState follows.
			if (mMouseDownButton != null) {
				mMouseDownButton.ButtonEditor.ClearMouseState();
				mMouseDownButton = null;
			}
		}

		void mGrid_MouseDown(object sender, MouseEventArgs e)
		{
		    // Clear the highlight state of any other button editors first.		    		    
			if (mMouseDownButton != null) {
				mMouseDownButton.ButtonEditor.ClearMouseState();
				mMouseDownButton = null;
			}

			HitInfo hit = mGrid.ComputeHitInfo(e.X, e.Y);
			if (hit.Column != null && hit.Row != null && hit.InGroupHeader == false)
			{
				ButtonValue button = hit.Row[hit.Column.DataIndex] as ButtonValue;
				if (button != null) {
					if (e.Button == MouseButtons.Left) {
						button.ButtonEditor.SetMouseDown(hit.Row, hit.Column, new Point(e.X, e.Y));
    					// Remembered so that MouseUp or the next MouseDown can clear its state
    					// wherever the pointer is.
    					mMouseDownButton = button;
					}
					else {
						button.ButtonEditor.ClearMouseState();
					}
				}
			}
		}

		void mGrid_CustomDrawGridCell(object sender, CustomDrawGridCellEventArgs e)
		{
			if (e.Row != null && e.Column != null)
			{
				ButtonValue button = e.Row[e.Column.DataIndex] as ButtonValue;
				if (button != null)
				{
					// The screen position is converted to grid client coordinates, the space the
					// editor's Paint receives.
					Point p = Control.MousePosition;
					p = mGrid.PointToClient(p);
					MouseButtons b = Control.MouseButtons;
					e.DrawCellBackground();
					e.DrawCellBorder();
					button.ButtonEditor.Paint(e.Graphics, e.GraphicsCache, e.BoundingRect, e.Style, mGrid.Font, p, b);
					e.Handled = true;
				}
			}
		}
		#endregion

		#region IDisposable Members

		/// <summary>
		/// Releases resources and disconnects from the associated 
		/// <see cref="T4Grid"/>.
		/// </summary>
		public void Dispose()
		{
			// Removing with new delegate instances works because delegate equality compares the
			// target and the method.
			mGrid.CustomDrawGridCell -= new T4Grid.CustomDrawGridCellEventHandler(mGrid_CustomDrawGridCell);
			mGrid.MouseDown -= new MouseEventHandler(mGrid_MouseDown);
			mGrid.MouseUp -= new MouseEventHandler(mGrid_MouseUp);
			mGrid.MouseMove -= new MouseEventHandler(mGrid_MouseMove);
			mGrid.MouseLeave -= new EventHandler(mGrid_MouseLeave);
		}
		#endregion

	} // End of class ButtonController
} // End of name space...
