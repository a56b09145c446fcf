/*
 * Geometry and drawing helpers for System.Drawing: finding rectangle centers and centering one
 * rectangle on a point or another rectangle, drawing text shrunk to fit a box, and drawing small
 * filled arrows in four directions. The centering overloads are built on CenterPoint, and the text
 * helper saves and restores the Graphics state around the transforms it applies. Each arrow method
 * first fits an odd-height or even-width triangle inside the given rectangle, then fills and
 * outlines a GraphicsPath with whichever of brush and pen is not null.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace DALLEDEX.T4Grid.Types.Extensions
{
	public static class GraphicsExtensions
	{
		public static PointF CenterPoint(this RectangleF r)
		{
			return new PointF(r.X + (r.Width / 2), r.Y + (r.Height / 2));
		}

		public static Point CenterPoint(this Rectangle r)
		{
			// Integer division rounds the half-size down, so a rectangle at X=0 with Width 5 has
			// center X 2.
			return new Point(r.X + (r.Width / 2), r.Y + (r.Height / 2));
		}

		/// <summary>
		/// Keeps the size and moves the rectangle so its center lands on pt.
		/// </summary>
		public static RectangleF CenteredOn(this RectangleF rect, PointF pt)
		{
			return new RectangleF(
				pt.X - (rect.Width / 2),
				pt.Y - (rect.Height / 2),
				rect.Width,
				rect.Height);
		}

		public static Rectangle CenteredOn(this Rectangle rect, Point pt)
		{
			return new Rectangle(
				pt.X - (rect.Width / 2),
				pt.Y - (rect.Height / 2),
				rect.Width,
				rect.Height);
		}
		
		/// <summary>
		/// Centers rect on r's center point; only r's position and size are read.
		/// </summary>
		public static RectangleF CenteredOn(this RectangleF rect, RectangleF r)
		{
			return rect.CenteredOn(r.CenterPoint());
		}

		public static Rectangle CenteredOn(this Rectangle rect, Rectangle r)
		{
			return rect.CenteredOn(r.CenterPoint());
		}

		/// <summary>
		/// Lets a RectangleF be drawn through the float-coordinate DrawRectangle overload.
		/// </summary>
		public static void DrawRectangle(this Graphics g, Pen pen, RectangleF rect)
		{
			g.DrawRectangle(pen, rect.X, rect.Y, rect.Width, rect.Height);
		}

		/// <summary>
		/// Renders a string centered in a rectangle (whether the string can fit or
		/// not).
		/// </summary>
		/// <param name="g"></param>
		/// <param name="s"></param>
		/// <param name="font"></param>
		/// <param name="brush"></param>
		/// <param name="layoutRectangle"></param>
		/// <param name="format"></param>
		public static Tuple<SizeF,float> DrawStringInBounds(this Graphics g, string s, 
			Font font, Brush brush, RectangleF layoutRectangle, StringFormat format)
		{
			// A prescale of 1 lets the text shrink only when it would not otherwise fit.
			return g.DrawStringInBounds(s, font, brush, layoutRectangle, format, 1.0f);
		}

		/// <summary>
		/// Returns the unscaled measured size and the scale factor used, or an empty size with
		/// scale 0 when nothing is drawn.
		/// </summary>
		public static Tuple<SizeF,float> DrawStringInBounds(this Graphics g, string s, Font font, 
			Brush brush, RectangleF layoutRectangle, StringFormat format, float preScale)
		{
			// A zero-size box would give a zero scale factor, so it is rejected up front.
			if(layoutRectangle.Width == 0 || layoutRectangle.Height == 0)
				return new Tuple<SizeF, float>(SizeF.Empty, 0);

			// The translate and scale transforms below are undone by the Restore in finally.
			var state = g.Save();
			try
			{
				// Measuring at an unbounded width gives the text's natural single-run size before
				// any fitting.
				SizeF sz = g.MeasureString(s, font, int.MaxValue, format);

				var scaleF = preScale;
				// Scaling is used when the text overflows either axis or the caller asks for a
				// prescale below 1.
				if(sz.Width > layoutRectangle.Width || sz.Height > layoutRectangle.Height || preScale < 1)
				{
					// Get the scale factor we need (don't allow it to scale
					// up the font size, only down.
					var fx = Math.Min(layoutRectangle.Width / sz.Width, 1);
					// Each axis ratio is capped at 1, so text is never enlarged: a 100x20 box with
					// 200x10 text gives fx 0.5, fy 1.
					var fy = Math.Min(layoutRectangle.Height / sz.Height, 1);
					// The smaller ratio wins so both axes fit; in the example the scale is 0.5.
					scaleF = Math.Min(fx, fy);
					// A caller prescale below the fit ratio shrinks the text further.
					scaleF = Math.Min(scaleF, preScale);

					// The anchor point starts at the box center and moves to an edge for Near or
					// Far alignment on each axis.
					var pt = layoutRectangle.CenterPoint();
					if(format.Alignment == StringAlignment.Near)
						pt = new PointF(layoutRectangle.X, pt.Y);
					else if(format.Alignment == StringAlignment.Far)
						pt = new PointF(layoutRectangle.Right, pt.Y);

					if(format.LineAlignment == StringAlignment.Near)
						pt = new PointF(pt.X, layoutRectangle.Y);
					else if(format.LineAlignment == StringAlignment.Far)
						pt = new PointF(pt.X, layoutRectangle.Bottom);

					// Translating to the anchor before scaling makes the scale act around that
					// point, so the text shrinks toward it.
					g.TranslateTransform(pt.X, pt.Y);
					g.ScaleTransform(scaleF, scaleF);
					
					// Drawn at the origin of the moved space, the format's alignments place the
					// text relative to the anchor point.
					g.DrawString(s, font, brush, 0, 0, format);
					return new Tuple<SizeF, float>(sz, scaleF);
				}
				else	// No scaling necessary
				{
					// Text that fits is drawn into the box unchanged with scale 1.
					g.DrawString(s, font, brush, layoutRectangle, format);
					return new Tuple<SizeF, float>(sz, 1f);
				}
			}
			catch(Exception e)
			{
				// A drawing failure is traced, and the method falls through to return an empty
				// size with scale 0.
				Tracing.ErrorTrace("GraphicsExtensions.DrawStringInBounds(), Error rendering string '{0}': {1}", s, e);
			}
			finally
			{
				g.Restore(state);
			}
			return new Tuple<SizeF, float>(SizeF.Empty, 0);
		}

		/// <summary>
		/// Draws a right-pointing arrow in a region.
		/// </summary>
		/// <param name="g"></param>
		/// <param name="r"></param>
		/// <param name="pen"></param>
		/// <param name="brush"></param>
		public static void DrawArrowRight(this Graphics g, Rectangle r, Pen pen, Brush brush)
		{
			// An even height is reduced by one so the arrow has an odd height and a single middle
			// row for its tip.
			int EvenHeight = r.Height;
			EvenHeight -= EvenHeight % 2 == 0 ? 1 : 0;
			// Width is half the height rounded up: height 10 becomes 9, giving width 5.
			var width = ((EvenHeight + 1) / 2);
			// The arrow region is centered in r on both axes.
			var arrowRegion = new Rectangle(r.Left + (r.Width - width) / 2, r.Top + (r.Height - EvenHeight) / 2,
				width, EvenHeight);
			// The path is added to the using-scoped collection, tying its lifetime to this block.
			using(var disposables = new DisposableCollection())
			{
				var gp = new GraphicsPath();
				disposables.Add(gp);
				// The left edge starts one pixel above the region's top and runs to the tip at the
				// middle of the right edge.
				gp.AddLine(arrowRegion.Left, arrowRegion.Top - 1, arrowRegion.Right, arrowRegion.Top + (arrowRegion.Bottom - arrowRegion.Top) / 2);
				gp.AddLine(arrowRegion.Right, arrowRegion.Top + (arrowRegion.Bottom - arrowRegion.Top) / 2, arrowRegion.Left, arrowRegion.Bottom);
				gp.CloseFigure();

				// Either step is skipped when its brush or pen is null, so an arrow can be filled
				// only, outlined only, or both.
				if(brush != null)
					g.FillPath(brush, gp);
				if(pen != null)
					g.DrawPath(pen, gp);
			}
		}

		/// <summary>
		/// Draws a left-pointing arrow in a region.
		/// </summary>
		/// <param name="g"></param>
		/// <param name="r"></param>
		/// <param name="pen"></param>
		/// <param name="brush"></param>
		public static void DrawArrowLeft(this Graphics g, Rectangle r, Pen pen, Brush brush)
		{
			// Same sizing as the right arrow: an even height drops by one and the width is half of
			// it rounded up.
			int EvenHeight = r.Height;
			EvenHeight -= EvenHeight % 2 == 0 ? 1 : 0;
			var width = ((EvenHeight + 1) / 2);
			var arrowRegion = new Rectangle(r.Left + (r.Width - width) / 2, r.Top + (r.Height - EvenHeight) / 2,
				width, EvenHeight);
			using (var disposables = new DisposableCollection())
			{
				var gp = new GraphicsPath();
				disposables.Add(gp);
				// The tip sits at the middle of the left edge and the slope runs up to one pixel
				// above the top-right corner.
				gp.AddLine(arrowRegion.Left, arrowRegion.Top + (arrowRegion.Bottom - arrowRegion.Top) / 2,
					arrowRegion.Right, arrowRegion.Top - 1);
				// The base is the vertical right edge; closing the figure returns to the tip.
				gp.AddLine(arrowRegion.Right, arrowRegion.Top - 1, 
					arrowRegion.Right, arrowRegion.Bottom);
				gp.CloseFigure();

				if(brush != null)
					g.FillPath(brush, gp);
				if(pen != null)
					g.DrawPath(pen, gp);
			}
		}

		/// <summary>
		/// Draws a down-pointing filled arrow in a region.
		/// </summary>
		/// <param name="g"></param>
		/// <param name="r"></param>
		/// <param name="pen"></param>
		/// <param name="brush"></param>
		public static void DrawArrowDown(this Graphics g, Rectangle r, Pen pen, Brush brush)
		{
			// An odd width is reduced by one so the base is even and the apex lands on its exact
			// middle.
			int EvenWidth = r.Width;
			EvenWidth -= EvenWidth % 2 != 0 ? 1 : 0;
			// The height is half the width: width 11 becomes 10, giving height 5.
			var height = EvenWidth / 2;
			var arrowRegion = new Rectangle(r.Left + (r.Width - EvenWidth) / 2, r.Top + (r.Height - height) / 2,
				EvenWidth, height);
			using(var disposables = new DisposableCollection())
			{
				var gp = new GraphicsPath();
				disposables.Add(gp);
				// The base runs across the top edge and the apex sits at the bottom center.
				gp.AddLine(arrowRegion.Left, arrowRegion.Top, arrowRegion.Right, arrowRegion.Top);
				gp.AddLine(arrowRegion.Right, arrowRegion.Top, arrowRegion.Left + (arrowRegion.Width / 2), arrowRegion.Bottom);
				gp.CloseFigure();

				if(brush != null)
					g.FillPath(brush, gp);
				if(pen != null)
					g.DrawPath(pen, gp);
			}
		}

		/// <summary>
		/// Draws an up-pointing filled arrow in a region.
		/// </summary>
		/// <param name="g"></param>
		/// <param name="r"></param>
		/// <param name="pen"></param>
		/// <param name="brush"></param>
		public static void DrawArrowUp(this Graphics g, Rectangle r, Pen pen, Brush brush)
		{
			// Same sizing as the down arrow, but the triangle is flipped.
			int EvenWidth = r.Width;
			EvenWidth -= EvenWidth % 2 != 0 ? 1 : 0;
			var height = EvenWidth / 2;
			var arrowRegion = new Rectangle(r.Left + (r.Width - EvenWidth) / 2, r.Top + (r.Height - height) / 2,
				EvenWidth, height);
			using(var disposables = new DisposableCollection())
			{
				var gp = new GraphicsPath();
				disposables.Add(gp);
				// The apex sits at the top center and the first side runs to the bottom-right
				// corner.
				gp.AddLine(arrowRegion.Left + (arrowRegion.Width / 2), arrowRegion.Top,
					arrowRegion.Right, arrowRegion.Bottom);
				// The base runs along the bottom edge; closing the figure returns to the apex.
				gp.AddLine(arrowRegion.Right, arrowRegion.Bottom, arrowRegion.Left, arrowRegion.Bottom);
				gp.CloseFigure();

				if(brush != null)
					g.FillPath(brush, gp);
				if(pen != null)
					g.DrawPath(pen, gp);
			}
		}
	}
}
