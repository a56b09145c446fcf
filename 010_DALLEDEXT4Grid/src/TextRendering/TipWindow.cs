using static DALLEDEX.T4Grid.T4Grid;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Grid.TextRendering
{
	using System;
	using System.Drawing;
	using System.Windows.Forms;

	/// <summary>
	/// Class TipWindow.
	/// </summary>
	/// <seealso cref="System.Windows.Forms.Form" />
	public class TipWindow : Form
	{
		private Form mParentForm;
		/// <summary>
		/// Row currently shown. It is null once the window closes, so the next Display for any row
		/// repaints.
		/// </summary>
		private uint? mDisplayedRowId;
		/// <summary>
		/// Work run on the next timer tick. The 50 ms delay gives the cursor time to move onto the
		/// tip before it closes.
		/// </summary>
		private Action mDelayedAction;
		private DALLEDEX.T4Grid.TextRendering.MarkupLabel markupLabel1;
		private Timer timer1;
		private System.ComponentModel.IContainer components;

		/// <summary>
		/// Initializes a new instance of the <see cref="TipWindow" /> class.
		/// </summary>
		/// <param name="parentForm">The parent form.</param>
		public TipWindow( Form parentForm )
		{
			InitializeComponent();
			mParentForm = parentForm;
		}

		/// <summary>
		/// Displays the specified rowid.
		/// </summary>
		/// <param name="rowid">The rowid.</param>
		/// <param name="tip">The tip.</param>
		/// <param name="location">The location.</param>
		[CLSCompliant( false )]
		public void Display( uint rowid, string tip, Point location )
		{
			// Any new display cancels a pending delayed close.
			if (timer1 != null)
				timer1.Enabled = false;
			// The same row is already shown, so content and size are kept as they are.
			if (rowid == mDisplayedRowId)
				return;

			this.markupLabel1.BackColor = EditorThemeStyles.ControlBackColor;
			this.markupLabel1.ForeColor = EditorThemeStyles.ControlTextColor;

			Size size;
			if (Visible)
			{
				//	If already visible, update with new text
				mDisplayedRowId = rowid;
				// Cleared before measuring so the old tip is not drawn at the new size.
				markupLabel1.Text = "";
				Location = location;
				size = GetOptimalLabelSize(tip);
				//	Set a window minimum size since we know the core renderer calculations are pretty accurate.
				size = new Size(Math.Max(350, size.Width + 10), Math.Max(75, size.Height + 20));
				Tracing.Trace("TipWindow.Display(), Optimal window size: {0}", size);
				if (!size.IsEmpty)
					this.Size = size;
        
        markupLabel1.Text = tip;
      }
      else
      {
				//	Otherwise, show using the standard technique
				mDisplayedRowId = rowid;
				markupLabel1.Text = "";
				// A hidden window is shown first and then sized. The visible branch above moves
				// and resizes in place.
				PopupHelper.ShowPopup( mParentForm, this, location, false );
				size = GetOptimalLabelSize( tip );
				//	Set a window minimum size since we know the core renderer calculations are pretty accurate.
				size = new Size( Math.Max( 350, size.Width + 10 ), Math.Max( 75, size.Height + 20 ) );
				Tracing.Trace( "TipWindow.Display(), Optimal window size: {0}", size );
				if ( !size.IsEmpty )
					this.Size = size;

				markupLabel1.Text = tip;
			}
		}

		private Size GetOptimalLabelSize( string text )
		{
			// Layout box of 350 wide by 130 high, returned unchanged if nothing is measured.
			Rectangle rect = new Rectangle( 0, 0, 350, 130 );
			Size sz = rect.Size;
			// Non-interactive markup parse. Not dependent on parent form.
			MarkupPainter p = new MarkupPainter(text, this.markupLabel1.Font, this.markupLabel1.BackColor, this.markupLabel1.ForeColor, this.markupLabel1.AnchorForeColor, this.markupLabel1.MarkBackColor);
			if (p != null)
			{
				using (var g = this.CreateGraphics())
				{
					// Measures on a 1x1 bitmap compatible with this window's graphics, so nothing
					// is drawn on screen.
					using (var bitmap = new Bitmap(1, 1, g))
					{
						using (var g2 = Graphics.FromImage(bitmap))
						{
							sz = p.Meaure(g2, rect, out var height);
							height += 8;
						}
					}
				}
			}
			return sz;
		}

		/// <summary>
		/// Closes the window.
		/// </summary>
		public void CloseWindow()
		{
			timer1.Enabled = false;
			// Closes only if the cursor is outside the window when the tick fires, so moving onto
			// the tip keeps it open.
			mDelayedAction = () =>
			{
				Point p = Cursor.Position;
				if ( !Bounds.Contains( p ) )
					PopupHelper.ClosePopup( this );
			};
			timer1.Enabled = true;
		}

		/// <inheritdoc />
		/// <summary>Hides the window instead of closing it.</summary>
		/// <param name="e">The event arguments.</param>
		protected override void OnClosing( System.ComponentModel.CancelEventArgs e )
		{
			// Closing becomes hiding so this instance can be shown again. Clearing the row stops a
			// later Display for the same row from being skipped.
			mDisplayedRowId = null;
			Hide();
			e.Cancel = true;
			base.OnClosing( e );
		}

		/// <inheritdoc/>
		protected override void OnMouseLeave(EventArgs e)
		{
			base.OnMouseLeave(e);
			this.CloseWindow();
		}

		private void markupLabel1_AnchorClick( object sender, AnchorClickEventArgs e )
		{
			try
			{
				// Launch failures are traced, not rethrown, so a bad link does not raise an
				// exception on the UI thread.
				System.Diagnostics.Process.Start( e.Anchor.HRef );
			}
			catch ( Exception ex )
			{
				Tracing.ErrorTrace( "TipWindow.markupLabel1_AnchorClick() Error launching anchor target: [{0}] {1}", e.Anchor.HRef, ex );
			}
		}

		private void timer1_Tick(object sender, EventArgs e)
		{
			// Disabled first so each CloseWindow call runs its action at most once. Exceptions
			// from the action are traced, not rethrown.
			timer1.Enabled = false;
			if (mDelayedAction != null)
			{
				try
				{
					mDelayedAction.Invoke();
				}
				catch (Exception ex)
				{
					Tracing.ErrorTrace("TipWindow.timer1_Tick(), Delayed action execution resulted in an unhandled exception: {0}", ex);
				}
			}
		}
		/// <inheritdoc />
		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		/// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.markupLabel1 = new DALLEDEX.T4Grid.TextRendering.MarkupLabel();
			this.timer1 = new System.Windows.Forms.Timer(this.components);
			this.SuspendLayout();
			// 
			// markupLabel1
			// 
			this.markupLabel1.BackColor = System.Drawing.Color.White;
			this.markupLabel1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.markupLabel1.InternalMargin = 6;
			this.markupLabel1.Location = new System.Drawing.Point( 0, 0 );
			this.markupLabel1.Name = "markupLabel1";
			this.markupLabel1.Size = new System.Drawing.Size( 353, 128 );
			this.markupLabel1.TabIndex = 0;
			this.markupLabel1.Text = "<body bgcolor=\"#FCF0AD\">Tip window.</body>";
			this.markupLabel1.AnchorClick += new System.EventHandler<DALLEDEX.T4Grid.TextRendering.AnchorClickEventArgs>( this.markupLabel1_AnchorClick );
			// 
			// timer1
			// 
			this.timer1.Interval = 50;
			this.timer1.Tick += new System.EventHandler(this.timer1_Tick);
			// 
			// TipWindow
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF( 6F, 13F );
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size( 353, 128 );
			this.Controls.Add( this.markupLabel1 );
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
			this.Name = "TipWindow";
			this.Text = "TipWindow";
			this.TopMost = true;
			this.ResumeLayout( false );

		}
	}
}
