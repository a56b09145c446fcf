/*
 * Hosts an IColorMap control in a borderless, topmost popup window and turns the map's events into
 * the popup's own events. A hover on the map raises ColorChanged, and the owner then reads
 * SelectedColor back from the map. A click on the map or the Enter key closes the form. Escape
 * only raises CancelPopup, so the owner decides whether to close it.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DALLEDEX.T4Grid.UserEdit.Editors
{
	/// <summary>
	/// Summary description for LegacyColorEditPopupForm.
	/// </summary>
	internal class LegacyColorEditPopupForm : System.Windows.Forms.Form
	{
		public event EventHandler ColorChanged;
		public event EventHandler CancelPopup;

		private IColorMap colorMap;
		private System.ComponentModel.Container components = null;

		public Color SelectedColor { get { return colorMap.SelectedColor; } }

		public LegacyColorEditPopupForm(IColorMap colormap)
		{
			InitializeComponent();
			colorMap = colormap;
			
			this.SuspendLayout();
			colorMap.Control.Location = new System.Drawing.Point(0, 0);
			colorMap.Control.Name = "colorMap";
			colorMap.Control.Size = colormap.MapSize;
			colorMap.Control.TabIndex = 0;
			colorMap.Control.Left = 1;
			colorMap.Control.Top = 1;
			// The map sits at (1,1) and the client area is two pixels larger than the map, which
			// leaves a one-pixel frame for OnPaint to outline. For example, a 172x144 map gives a
			// 174x146 client area.
			this.ClientSize = new Size(colorMap.Control.Width + 2, colorMap.Control.Height + 2);
			this.Controls.Add(colorMap.Control);
			this.ResumeLayout();
			
			colorMap.ColorMapHover += new ColorMapEventHandler(colorMap_ColorMapHover);
			colorMap.ColorMapClick += new ColorMapEventHandler(colorMap_ColorMapClick);
		}

		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.SuspendLayout();
			// 
			// LegacyColorEditPopupForm
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(192, 140);
			this.ControlBox = false;
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
			this.KeyPreview = true;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "LegacyColorEditPopupForm";
			this.ShowInTaskbar = false;
			this.TopMost = true;
			this.ResumeLayout(false);

		}
		#endregion

		protected override void OnPaint(PaintEventArgs e)
		{
			base.OnPaint (e);
			e.Graphics.DrawRectangle(Pens.Black, ClientRectangle.X, ClientRectangle.Y, ClientRectangle.Width - 1, ClientRectangle.Height - 1);
		}

		protected override void OnKeyDown(KeyEventArgs e)
		{
			// KeyPreview is set in InitializeComponent, so keys reach this handler even when the
			// map control has focus.
			if (e.KeyData == Keys.Enter)
				Close();
			else if (e.KeyData == Keys.Escape && CancelPopup != null)
				CancelPopup(this, new EventArgs());

			base.OnKeyDown(e);
		}
		
		private void colorMap_ColorMapHover(object sender, ColorMapEventArgs e)
		{
			if (ColorChanged != null) ColorChanged(this, new EventArgs());
		}
		
		private void colorMap_ColorMapClick(object sender, ColorMapEventArgs e)
		{
			// Closing is queued with BeginInvoke instead of done inline, so the form is not closed
			// from inside the map's own mouse-down handler.
			this.BeginInvoke(new MethodInvoker(this.Close));
		}
	}
}
