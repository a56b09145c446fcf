/*
 * Draws a fixed palette of 90 chips, nine rows of ten, once into a shared bitmap and lets the user
 * pick a color by the chip nearest the pointer. The static constructor builds both the image and
 * ColorMapping, the grid of chip rectangles used for hit-testing. Each instance paints that image,
 * tracks the current chip from mouse moves, and raises ColorMapHover on every move and on leave.
 * ColorMapClick is raised on mouse down. SelectedColor falls back to OriginalColor whenever no
 * chip is current.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DALLEDEX.T4Grid.UserEdit.Editors
{
	/// <summary>
	/// Summary description for LegacyColorMap.
	/// </summary>
	internal class LegacyColorMap : System.Windows.Forms.Control, IColorMap
	{
		public event ColorMapEventHandler ColorMapClick;
		public event ColorMapEventHandler ColorMapHover;

		private class ColorChip
		{
			/// <summary>
			/// A 12x12 rectangle that serves both as the hit-test centre and as the highlight
			/// frame.
			/// </summary>
			public readonly Rectangle Area;
			public readonly Color Color;

			public ColorChip(Rectangle rect, Color color)
			{
				Area = rect;
				Color = color;
			}
		}

		/// <summary>
		/// The highlighted chip; it is null before the first mouse move and after the pointer
		/// leaves.
		/// </summary>
		private ColorChip mCurrChip;
		private Color mOrigColor = Color.Black;
		private Color mCurrColor = Color.Black;


		public LegacyColorMap()
		{
		}

		public System.Windows.Forms.Control Control { get { return this; } }

		public Color OriginalColor { get { return mOrigColor; } set { mOrigColor = value; } }
		public Color SelectedColor { get { return mCurrChip != null ? mCurrChip.Color : mOrigColor; } }

		public Size MapSize { get { return ColorMapImage.Size; } }

		/// <summary>
		/// Static members, built once and shared by all instances. MapSize reports the bitmap size,
		/// so the host sizes the control to match the image.
		/// </summary>
		private static readonly Image ColorMapImage;
		private static readonly ColorChip[][] ColorMapping;

		static LegacyColorMap()
		{
			ColorMapImage = new Bitmap(172, 144);
			// Row 0 is the top strip, rows 1 to 5 are the stacked block, row 6 is the strip below
			// the first separator, and rows 7 and 8 are the strips below the second separator.
			ColorMapping = new ColorChip[9][];
			InitializeImage();
		}

		private static void InitializeImage()
		{
			// Any exception is only traced and is not rethrown.
			try
			{
				using (DisposableCollection list = new DisposableCollection())
				{
					Graphics g = Graphics.FromImage(ColorMapImage);
					list.Add(g);
					g.Clear(Color.White);

					// Each row holds ten packed ARGB values. Rows 0 to 5 feed ColorMapping 0 to 5,
					// and row 6 feeds ColorMapping[6].
					uint[,] lightcolors = new uint[,]
					{
						{ 0xFFFFFFFF, 4278190080, 4293848289, 4280240509, 4283400637, 4290793549, 4288396121, 4286604450, 4283149510, 4294415942, },
						{ 4294111986, 4286545791, 4292729283, 4291222000, 4292601329, 4294106331, 4293652957, 4293255404, 4292603635, 4294830810, },
						{ 4292401368, 4284045657, 4291083671, 4287476706, 4290301156, 4293245367, 4292338620, 4291609049, 4290239976, 4294694325, },
						{ 4290756543, 4282335039, 4287859027, 4283731412, 4288000983, 4292449940, 4291024539, 4289897159, 4287811036, 4294623375, },
						{ 4289045925, 4280690214, 4282991657, 4279711325, 4281753746, 4287969076, 4285960764, 4284434810, 4281435547, 4293094409, },
						{ 4286545791, 4278979596, 4280097552, 4279182398, 4280565857, 4284687395, 4283392296, 4282331473, 4280309863, 4288104454, },
						{ 4290772992, 4294901760, 4294950912, 4294967040, 4287811664, 4278235216, 4278235376, 4278218944, 4278198368, 4285542560, }, };
					// unchecked is required because the constant exceeds int.MaxValue; the bits
					// are kept as ARGB.
					Pen p = new Pen(Color.FromArgb(unchecked((int) 0xFFC5C5C5)));
					list.Add(p);
					g.DrawLine(p, 1, 90, 168, 90);

					int y = 3;
					int x = 3;
					int row = 0;

					ColorMapping[0] = new ColorChip[10];
					for (int i = 0; i < 10; ++i)
					{
						// The (int) cast of a uint element wraps in the default unchecked context,
						// so values above int.MaxValue keep their bit pattern for FromArgb.
						Color color = Color.FromArgb((int) lightcolors[row,i]);
						Brush b = new SolidBrush(color);
						list.Add(b);

						g.FillRectangle(b, x, y, 12, 12);
						g.DrawRectangle(p, x, y, 12, 12);
						ColorMapping[0][i] = new ColorChip(new Rectangle(x, y, 12, 12), color);
						// Columns are 17 pixels apart, at x = 3, 20, 37 and so on up to 156, so
						// the last 12-wide chip ends at 168.
						x += 17;
					}
					row++;

					y += 18;
					for (int j = 0; j < 5; ++j)
					{
						ColorMapping[j + 1] = new ColorChip[10];
						x = 3;
						for (int i = 0; i < 10; ++i)
						{
							Color color = Color.FromArgb((int) lightcolors[row,i]);
							Brush b = new SolidBrush(color);
							list.Add(b);

							// Fills are 13 high and the rows step by 13, so the rows at y=21, 34,
							// 47, 60 and 73 touch and form one block. The hit areas stay 12x12.
							g.FillRectangle(b, x, y, 12, 13);
							ColorMapping[j + 1][i] = new ColorChip(new Rectangle(x, y, 12, 12), color);
							x += 17;
						}
						row++;
						y += 13;
					}

					// Now draw the grayscale paint rects
					x = 3;
					y = 21;
					for (int i = 0; i < 10; ++i)
					{
						// Frames each column of the block. Starting at y=21, a 64-high outline
						// reaches y=85, which is the block's last filled pixel.
						g.DrawRectangle(p, x, y, 12, 64);
						x += 17;
					}

					// Now draw the standard colors
					x = 3;
					y = 94;
					ColorMapping[6] = new ColorChip[10];
					for (int i = 0; i < 10; ++i)
					{
						Color color = Color.FromArgb((int) lightcolors[row,i]);
						Brush b = new SolidBrush(color);
						list.Add(b);

						g.FillRectangle(b, x, y, 12, 12);
						g.DrawRectangle(p, x, y, 12, 12);
						ColorMapping[6][i] = new ColorChip(new Rectangle(x, y, 12, 12), color);
						x += 17;
					}

					g.DrawLine(p, 1, 110, 168, 110);
					uint[,] extracolors = new uint[,] {
						{ 4284506367, 4287077618, 4289583334, 4284514400, 4278190335, 4280295456, 4293980140, 4293190366, 4278233855, 4279944218, },
						{ 4294926432, 4294937489, 4294948545, 4287609995, 4294901760, 4294967040, 4292663763, 4292137160, 4294934272, 4278255360 } };
					ColorMapping[7] = new ColorChip[10];
					x = 3;
					y = 114;
					for (int i = 0; i < 10; ++i)
					{
						Color color = Color.FromArgb((int) extracolors[0,i]);
						Brush b = new SolidBrush(color);
						list.Add(b);
						
						g.FillRectangle(b, x, y, 12, 12);
						g.DrawRectangle(p, x, y, 12, 12);
						ColorMapping[7][i] = new ColorChip(new Rectangle(x, y, 12, 12), color);
						x += 17;
					}

					ColorMapping[8] = new ColorChip[10];
					x = 3;
					// The last strip ends at y=140, inside the 144-high bitmap.
					y = 128;
					for (int i = 0; i < 10; ++i)
					{
						Color color = Color.FromArgb((int) extracolors[1,i]);
						Brush b = new SolidBrush(color);
						list.Add(b);
						
						g.FillRectangle(b, x, y, 12, 12);
						g.DrawRectangle(p, x, y, 12, 12);
						ColorMapping[8][i] = new ColorChip(new Rectangle(x, y, 12, 12), color);
						x += 17;
					}
				}

			}
			catch (Exception ex)
			{
				System.Diagnostics.Trace.WriteLine(ex.ToString());
			}
		}
		
		protected override void OnPaintBackground(PaintEventArgs pevent)
		{
			// Overridden to remove flicker while tracking mouse moves.
		}

		protected override void OnPaint(PaintEventArgs e)
		{
			try
			{
				// The control is sized to MapSize, so the unscaled image fills it completely.
				e.Graphics.DrawImageUnscaled(ColorMapImage, 0, 0);
				
				if (mCurrChip != null)
				{
					// A red frame on the chip area with a white frame one pixel inside it marks
					// the hovered chip.
					e.Graphics.DrawRectangle(Pens.Red, mCurrChip.Area);
					e.Graphics.DrawRectangle(Pens.White,
						new Rectangle(
						mCurrChip.Area.X + 1,
						mCurrChip.Area.Y + 1,
						mCurrChip.Area.Width - 2,
						mCurrChip.Area.Height - 2));
				}
			}
			catch (Exception ex)
			{
				System.Diagnostics.Trace.WriteLine(ex.ToString());
			}
		}


		protected override void OnMouseLeave(EventArgs e)
		{
			base.OnMouseLeave (e);
			// With no current chip, SelectedColor returns the original color, and the hover event
			// carries that color so the host can revert its preview.
			mCurrChip = null;
			
			if (ColorMapHover != null)
				ColorMapHover(this, new ColorMapEventArgs(mOrigColor));

			Refresh();
		}

		protected override void OnMouseMove(MouseEventArgs e)
		{
			base.OnMouseMove (e);

			// Picks the chip whose centre is nearest the pointer across all chips, so even gaps
			// and separators snap to some chip. The strict < keeps the first chip in row-major
			// order on ties. For example, the pointer at (9,9) is exactly the centre of chip
			// [0][0], which is 3+6 on each axis.
			ColorChip closest = null;
			float closestDistance = float.MaxValue;

			for (int row = 0; row < ColorMapping.Length; ++row)
				for (int col = 0; col < ColorMapping[row].Length; ++col)
				{
					ColorChip c = ColorMapping[row][col];
					float distance = Distance(
						new Point(e.X, e.Y),
						new Point(c.Area.X + c.Area.Width / 2,
						          c.Area.Y + c.Area.Height / 2));

					if (distance < closestDistance)
					{
						closest = c;
						closestDistance = distance;
					}
				}
			
			// The control repaints only when the chip changes, but the hover event is raised on
			// every move.
			if (!Object.ReferenceEquals(mCurrChip, closest))
			{
				mCurrChip = closest;
				this.Refresh();
			}
			
			if (ColorMapHover != null && mCurrChip != null)
			{
				ColorMapHover(this, new ColorMapEventArgs(mCurrChip.Color));
			}
		}

		protected override void OnMouseDown(MouseEventArgs e)
		{
			base.OnMouseDown (e);
			// The click reports the chip chosen by the last mouse move; if there is none, no event
			// is raised.
			if (ColorMapClick != null && mCurrChip != null)
				ColorMapClick(this, new ColorMapEventArgs(mCurrChip.Color));
		}

		private float Distance(Point A, Point B)
		{
			float diffX = ((float) A.X) - B.X;
			float diffY = ((float) A.Y) - B.Y;
			return (float) Math.Sqrt((diffX * diffX) + (diffY * diffY));
		}
	}
}
