/*
 * Grid cell editor that pairs a color swatch with a "..." button; a mouse press on either one
 * opens a palette popup below the swatch. CreatePopupForm takes the map from a CustomColorMap
 * handler, or a LegacyColorMap if the handler gives none, and wires the form's events to this
 * editor. Hovering in the popup previews the color in the swatch and raises EditorValueChanged.
 * Escape restores the value from SetEditorValue, and any close raises PopupClosed and then
 * CommitEditor. The mouse handlers are detached while a popup is open and reattached afterwards.
 * The same swatch painting also renders grid cells through DrawCellContents.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Grid.UserEdit.Editors
{
	/// <summary>
	/// Grid editor that lets the user pick a color from a popup palette.
	/// </summary>
	public class LegacyColorEditor : System.Windows.Forms.UserControl, IGridEditor, IContentRenderer, IGridEditorEvents, IPopupEditor
	{
		/// <summary>
		/// Flat owner-drawn button with three looks. It raises ButtonDown on press rather than on
		/// release, so the popup opens as soon as the mouse goes down.
		/// </summary>
		private class PopupButton : System.Windows.Forms.Control
		{
			private enum ButtonMode
			{
				None,
				ButtonHighlight,
				ButtonDown
			}

			private ButtonMode mButtonMode = ButtonMode.None;

			public event System.EventHandler ButtonDown;

			public PopupButton()
			{
			}

			protected override void OnMouseEnter(System.EventArgs e)
			{
				mButtonMode = ButtonMode.ButtonHighlight;
				Refresh();
			}

			protected override void OnMouseLeave(System.EventArgs e)
			{
				mButtonMode = ButtonMode.None;
				Refresh();
			}

			protected override void OnMouseDown(MouseEventArgs e)
			{
				if (ClientRectangle.Contains(e.X, e.Y))
				{
					mButtonMode = ButtonMode.ButtonDown;
					if (ButtonDown != null)
						ButtonDown(this, new EventArgs());
				}
				else
					mButtonMode = ButtonMode.None;

				Refresh();
				base.OnMouseDown (e);
			}
		
			protected override void OnMouseUp(MouseEventArgs e)
			{
				// On release the button goes back to its highlighted look only if the pointer is
				// still over it.
				if (ClientRectangle.Contains(e.X, e.Y))
					mButtonMode = ButtonMode.ButtonHighlight;
				else
					mButtonMode = ButtonMode.None;
			
				Refresh();
				base.OnMouseUp (e);
			}

			protected override void OnPaint(PaintEventArgs e)
			{
				Pen borderPen = Pens.Black;
				Brush bushFace = SystemBrushes.Control;

				switch (mButtonMode)
				{
					case ButtonMode.ButtonHighlight:
						bushFace = SystemBrushes.ControlLightLight;
						break;
					case ButtonMode.ButtonDown:
						bushFace = SystemBrushes.ControlDark;
						break;
				}

				e.Graphics.FillRectangle(bushFace, ClientRectangle);
				e.Graphics.DrawRectangle(borderPen, ClientRectangle.X, ClientRectangle.Y, ClientRectangle.Width - 1, ClientRectangle.Height - 1);

				StringFormat format = new StringFormat(StringFormat.GenericDefault);
				format.Alignment = StringAlignment.Center;
				format.LineAlignment = StringAlignment.Center;

				e.Graphics.DrawString("...", this.Font, Brushes.Black, ClientRectangle, format);
				format.Dispose();
			}
		}
  		/// <summary>
  		/// Swatch that shows the current color. All drawing goes through PaintContents, so the same
  		/// output, or a custom handler's output, appears both here and in grid cells.
  		/// </summary>
  		private class ColorDisplay : System.Windows.Forms.UserControl
   		{
   			private Color mColor = Color.White;
 
   			public System.EventHandler<ColorEditorCustomPaintEventArgs> CustomDrawControlContents;

			protected override void OnPaintBackground(PaintEventArgs pevent)
			{
				
				pevent.Graphics.Clear(System.Drawing.SystemColors.Window);
			}

			protected override void OnPaint(System.Windows.Forms.PaintEventArgs e)
			{
				PaintContents(e.Graphics, ClientRectangle, mColor);
			}

   			public Color Color
   			{
   				get { return mColor; }

   				set
   				{
					mColor = value;
					this.Refresh();
				}	
   			}
   			
   			public object Value { get { return mColor; } }

			public void PaintContents (Graphics g, Rectangle boundrect, Color color)
			{
				if (CustomDrawControlContents != null)
				{
					ColorEditorCustomPaintEventArgs args = new ColorEditorCustomPaintEventArgs(g, boundrect, color);
					// Handlers get the display's parent, the editor, as the sender. An exception
					// from a handler is traced, and nothing else is drawn for that paint.
					try { CustomDrawControlContents(this.Parent, args); }
					catch (Exception ex)
					{
						Tracing.ErrorTrace("LegacyColorEditor.ColorDisplay.Paint(), " +
							"Handler of CustomDrawControlContents event raised an unhandled " +
							"exception: {0}", ex);
					}
				}
				else
					PaintDisplay(g, boundrect, color);
			}
			
			public static void PaintDisplay (Graphics g, Rectangle boundrect, Color color)
			{
				// The swatch is inset three pixels on each side. For example, a 40x20 bound gives
				// a 34x14 fill at (3,3), and because DrawRectangle covers one pixel more, its
				// outline spans x=3 to x=37.
				Rectangle irect = new Rectangle(
					boundrect.X + 3,
					boundrect.Y + 3,
					boundrect.Width - 6,
					boundrect.Height - 6);

				Brush b = new SolidBrush(color);
				g.FillRectangle(b, irect);
				g.DrawRectangle(Pens.Black, irect);
				b.Dispose();
			}
   		}
		
		PopupButton button1;
		ColorDisplay colorDisplay1;

		/// <summary>
		/// Holds the value last given to SetEditorValue. The popup receives it as OriginalColor,
		/// and Escape restores it.
		/// </summary>
		private Color mOrigValue = Color.Black;

		public event System.EventHandler EditorValueChanged;
		public event System.EventHandler CommitEditor;
		public event System.EventHandler CancelEditor;

		public Control Control { get { return this; } }

		public void SetEditorValue (object val)
		{
			// Any value that is not a Color, including null, is ignored and the previous value
			// stays.
			if (val is Color)
			{
				mOrigValue = (Color) val;
				colorDisplay1.Color = (Color) val;
			}
		}
		
		public object GetEditorValue () { return colorDisplay1.Color; }

		public event PopupEventHandler ShowPopup;
		public event System.EventHandler PopupClosed;

		public void OpenPopup ()
		{
			// Detaches the mouse handlers so that a press on the swatch or the button while this
			// popup is up does not call OpenPopup again.
			DisableButtons();
			System.Windows.Forms.Form f = CreatePopupForm();
			// Screen point at the swatch's bottom-left corner, where the popup is placed.
			Point location = PointToScreen(new Point(colorDisplay1.Left, colorDisplay1.Bottom));
			// Raised before the popup is shown, so subscribers receive a form that is already
			// wired to this editor.
			if (ShowPopup != null)
				ShowPopup(this, new PopupEventArgs(f));
			PopupHelper.ShowPopup(
				FindForm(),
				f,
				location,
				new EventHandler<PopupHelper.PopupClosedEventArgs>(mPopupHelper_PopupClosed));
		}

		public void ClosePopup ()
		{
		}
		
		public class CustomColorMapEventArgs : System.EventArgs
		{
			public IColorMap ColorMap;
			internal CustomColorMapEventArgs () : base() {}
		}
		
		public delegate void CustomColorMapEventHandler(object sender, CustomColorMapEventArgs e);
		
		public event CustomColorMapEventHandler CustomColorMap;
		
		public event System.EventHandler<ColorEditorCustomPaintEventArgs> CustomDrawControlContents
		{
			add { colorDisplay1.CustomDrawControlContents += value; }
			remove { colorDisplay1.CustomDrawControlContents -= value; }
		}

		public static void DrawItem (Graphics g, Rectangle boundrect, Color color)
		{
			ColorDisplay.PaintDisplay(g, boundrect, color);
		}

		protected System.Windows.Forms.Form CreatePopupForm ()
		{
			IColorMap colorMap = null;

			// If the handler throws or leaves ColorMap null, the default LegacyColorMap is used
			// instead.
			if (CustomColorMap != null)
			{
				CustomColorMapEventArgs e = new CustomColorMapEventArgs();
				try { CustomColorMap(this, e); }
				catch (Exception ex)
				{
					Tracing.ErrorTrace("LegacyColorEditor.CreatePopupForm(), " +
						"CustomColorMap event handler raised an unhandled exception: {0}", ex);
				}
				if (e.ColorMap != null) colorMap = e.ColorMap;
			}

			if (colorMap == null)
				colorMap = new LegacyColorMap();

			colorMap.OriginalColor = mOrigValue;
			LegacyColorEditPopupForm f = new LegacyColorEditPopupForm(colorMap);
			// Each popup is a new form, so these subscriptions are removed again in
			// mPopupHelper_PopupClosed.
			f.Closing += new System.ComponentModel.CancelEventHandler(f_Closing);
			f.CancelPopup += new System.EventHandler(f_CancelPopup);
			f.ColorChanged += new System.EventHandler(f_ColorChanged);
			return f;
		}
		
		private void f_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
			// Deferred with BeginInvoke so the handlers are reattached after the close has been
			// processed. Whichever of this call and the one in mPopupHelper_PopupClosed runs
			// second finds mButtonsEnabled already set and does nothing.
			this.BeginInvoke(new MethodInvoker(EnableButtons));
		}


		public LegacyColorEditor()
		{
			InitializeComponent();
			button1.ButtonDown += new EventHandler(button1_ButtonDown);
			colorDisplay1.MouseDown += new MouseEventHandler(colorDisplay1_MouseDown);
			colorDisplay1.KeyDown += new KeyEventHandler(colorDisplay1_KeyDown);
		}
		
		private System.ComponentModel.Container components = null;

		protected override void Dispose( bool disposing )
		{
			if( disposing && (components != null) )
				components.Dispose();
			base.Dispose( disposing );
		}

		private void InitializeComponent()
		{
			this.colorDisplay1 = new ColorDisplay();
			this.button1 = new PopupButton();
			this.SuspendLayout();
			// 
			// colorDisplay1
			// 
			this.colorDisplay1.Anchor = ((System.Windows.Forms.AnchorStyles) (((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
				| System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right));
			this.colorDisplay1.Location = new System.Drawing.Point(2, 2);
			this.colorDisplay1.Name = "colorDisplay1";
			this.colorDisplay1.Size = new System.Drawing.Size(228, 32);
			this.colorDisplay1.TabIndex = 0;
			this.colorDisplay1.Text = "colorDisplay1";
			// 
			// button1
			// 
			this.button1.Anchor = ((System.Windows.Forms.AnchorStyles) ((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
				| System.Windows.Forms.AnchorStyles.Right));
			this.button1.Location = new System.Drawing.Point(230, 2);
			this.button1.Name = "button1";
			this.button1.Size = new System.Drawing.Size(24, 22);
			this.button1.TabIndex = 1;
			this.button1.Text = "^";
			// 
			// IntegerEditor
			// 
			this.Controls.Add(this.button1);
			this.Controls.Add(this.colorDisplay1);
			this.Name = "IntegerEditor";
			this.Size = new System.Drawing.Size(258, 36);
			this.ResumeLayout(false);
		}
		
		void EnableButtons ()
		{
			if (!mButtonsEnabled)
			{
				button1.ButtonDown += new EventHandler(button1_ButtonDown);
				colorDisplay1.MouseDown += new MouseEventHandler(colorDisplay1_MouseDown);

				mButtonsEnabled = true;
			}
		}

		void DisableButtons ()
		{
			if (mButtonsEnabled)
			{
				// A newly built delegate removes the earlier subscription, because delegates
				// compare equal by target and method.
				button1.ButtonDown -= new EventHandler(button1_ButtonDown);
				colorDisplay1.MouseDown -= new MouseEventHandler(colorDisplay1_MouseDown);

				mButtonsEnabled = false;
			}
		}
		
		protected override void OnSizeChanged(EventArgs e)
		{
			base.OnSizeChanged (e);

			// Add some stuff to fix up the design time goofiness.  Sigh.

			int buttonWidth = Math.Min(30, this.Height);
			// The button width is capped at 30. At the designer size of 258x36, the button is
			// 30x36 at x=228, and the swatch starts at x=1 and is 226 wide.
			button1.Width = buttonWidth;
			button1.Height = this.ClientRectangle.Height;		
			button1.Location = new Point(ClientRectangle.Right - buttonWidth, ClientRectangle.Top);

			colorDisplay1.Width = this.ClientRectangle.Width - buttonWidth - 2;
			colorDisplay1.Location = new Point(1, 1);
		}

		protected override bool IsInputKey(Keys keyData)
		{
			return base.IsInputKey (keyData);
		}

		protected override void OnKeyDown(KeyEventArgs e)
		{
			// colorDisplay1_KeyDown applies the same Enter and Escape handling to keys that arrive
			// at the swatch.
			if (e.KeyData == Keys.Enter && CommitEditor != null)
				CommitEditor(this, new EventArgs());
			else if (e.KeyData == Keys.Escape && CancelEditor != null)
				CancelEditor(this, new EventArgs());

			base.OnKeyDown(e);
		}

		
		protected override void OnPaintBackground(PaintEventArgs pevent)
		{
			
			pevent.Graphics.Clear(System.Drawing.SystemColors.Window);
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			base.OnPaint (e);
			if (this.BorderStyle == BorderStyle.None)
				e.Graphics.DrawRectangle(Pens.Black, ClientRectangle.X, ClientRectangle.Y, ClientRectangle.Width - 1, ClientRectangle.Height - 1);
		}

		private void button1_ButtonDown(object sender, EventArgs e)
		{
			OpenPopup();
		}
		
		private void mPopupHelper_PopupClosed (object sender, PopupHelper.PopupClosedEventArgs e)
		{
			// Detaching the form's events drops the form's references to this editor.
			// GetEditorValue returns the swatch color, so the commit below reports mOrigValue
			// after Escape, and the last hovered color after Enter or a click.
			LegacyColorEditPopupForm f = (LegacyColorEditPopupForm) e.Popup;
			f.Closing -=  new System.ComponentModel.CancelEventHandler(f_Closing);
			f.CancelPopup -= new System.EventHandler(f_CancelPopup);
			f.ColorChanged -= new System.EventHandler(f_ColorChanged);

			// Fire our event.
			if (PopupClosed != null)
				PopupClosed(this, new System.EventArgs());

			// Closing the popup counts as accepting the new value for the cell.
			if (CommitEditor != null) CommitEditor(this, new EventArgs());
			this.BeginInvoke(new MethodInvoker(EnableButtons));
		}

		private void f_ColorChanged(object sender, System.EventArgs e)
		{
			LegacyColorEditPopupForm f = (LegacyColorEditPopupForm) sender;
			// SelectedColor is the hovered chip's color, or the original color once the pointer
			// leaves the map. As a result, the swatch previews each hover and reverts when the
			// pointer leaves.
			colorDisplay1.Color = f.SelectedColor;
			if (EditorValueChanged != null) EditorValueChanged(this, new EventArgs());
		}

		private void f_CancelPopup(object sender, System.EventArgs e)
		{
			colorDisplay1.Color = mOrigValue;
			((LegacyColorEditPopupForm) sender).Close();
		}

		private void colorDisplay1_Click(object sender, System.EventArgs e)
		{
			OpenPopup();
		}
		
		private void colorDisplay1_MouseDown(object sender, MouseEventArgs e)
		{
			OpenPopup();
		}

		private void colorDisplay1_KeyDown(object sender, KeyEventArgs e)
		{
			if (e.KeyData == Keys.Enter && CommitEditor != null)
				CommitEditor(this, new EventArgs());
			else if (e.KeyData == Keys.Escape && CancelEditor != null)
				CancelEditor(this, new EventArgs());

			base.OnKeyDown(e);
		}

		public void DrawCellContents(CustomDrawGridCellEventArgs e)
		{
			// Only an exact Color value is drawn; null or any other type leaves the cell untouched
			// by this renderer. Painting goes through colorDisplay1, so CustomDrawControlContents
			// handlers also apply to cells.
			object contents = e.Row[e.Column.DataIndex];
			if (contents != null && contents.GetType() == typeof(Color))
				colorDisplay1.PaintContents(e.Graphics, e.BoundingRect, (Color) contents);
		}


		/// <summary>
		/// True while the mouse handlers of button1 and colorDisplay1 are attached. EnableButtons
		/// and DisableButtons check this flag so that no handler is added twice.
		/// </summary>
		private bool mButtonsEnabled = true;
	}
}
