/*
 * Prints a chart on a single page. A ProfileChart is first rendered into an off-screen bitmap
 * sized to the control, and that bitmap is then drawn into the page margins. Any other renderer
 * draws straight onto the printer graphics after a translate and an optional shrink. Both paths
 * save the graphics state, trace rendering errors without rethrowing, restore the state, and end
 * the job after one page.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Drawing.Printing;
using System.Windows.Forms;

using DALLEDEX.T4Chart.MarketProfile;
using DALLEDEX.T4Chart.Util;

namespace DALLEDEX.T4Chart.Printing
{
    class ChartPrintDocument : PrintDocument
    {
        private IOutputRenderer mChart;

        internal ChartPrintDocument(IOutputRenderer chart)
        {
            mChart = chart;
        }

        protected override void OnPrintPage(PrintPageEventArgs e)
        {
            // The as test sends only ProfileChart instances down the bitmap path.
            if (mChart as ProfileChart != null)
                OnPrintPage2(e);
            else
            {
                base.OnPrintPage(e);
                GraphicsState state = e.Graphics.Save();
                try
                {
                    using (DisposableCollection disposables = new DisposableCollection())
                    {
                        // Translating first puts the origin at the top-left margin corner, so the
                        // scale below shrinks around that corner and output stays inside the
                        // margins.
                        e.Graphics.TranslateTransform(
                            e.MarginBounds.X, e.MarginBounds.Y);

                        Rectangle outputbounds =
                            new Rectangle(0, 0,
                                e.MarginBounds.Width,
                                e.MarginBounds.Height);

                        // The chart is only ever shrunk to fit the margin width, never enlarged.
                        // Example: margins of 650 by 900 and a render width of 1300 give a scale
                        // of 0.5 and output bounds of 1300 by 1800, which the scale maps back onto
                        // the 650 by 900 margin area.
                        float scalefactor =
                            (float)e.MarginBounds.Width / (float)mChart.RenderSize.Width;
                        if (scalefactor < 1)
                        {
                            e.Graphics.ScaleTransform(scalefactor, scalefactor);
                            outputbounds = new Rectangle(0, 0,
                                (int)(e.MarginBounds.Width / scalefactor),
                                (int)(e.MarginBounds.Height / scalefactor));
                        }
                        else
                            scalefactor = 1;

                        // The paint arguments carry outputbounds, in the translated and scaled space.
                        PaintEventArgs pe = new PaintEventArgs(e.Graphics, outputbounds);
                        disposables.Add(pe);
                        mChart.RenderToDevice(pe);
                    }
                }
                catch (Exception x)
                {
                    Tracing.ErrorTrace("ChartPrintDocument.OnPrintPage(), Error rendering print document: {0}",
                        x);
                }
                finally
                {
                    // Restoring in finally undoes the translate and scale even when rendering
                    // throws.
                    e.Graphics.Restore(state);
                }
                e.HasMorePages = false;
            }
        }

        protected void OnPrintPage2(PrintPageEventArgs e)
        {
            base.OnPrintPage(e);
            GraphicsState state = e.Graphics.Save();
            try
            {
                using (DisposableCollection disposables = new DisposableCollection())
                {
                    ProfileChart profileChart = (ProfileChart)mChart;
                    Graphics g = profileChart.CreateGraphics();
                    disposables.Add(g);
                    // Passing the control's graphics gives the bitmap that resolution, while its
                    // pixel size matches the control.
                    Image image = new Bitmap(profileChart.Width, profileChart.Height, g);
                    Graphics gImg = Graphics.FromImage(image);
                    disposables.Add(gImg);
                    PaintEventArgs pe = new PaintEventArgs(gImg, new Rectangle(0, 0, image.Width, image.Height));
                    disposables.Add(pe);
                    mChart.RenderToDevice(pe);

                    // The image rectangle, placed at the margin corner, is handed to ScaleRect
                    // together with the margin bounds and ShrinkToFit before drawing.
                    Rectangle r = Geometry.ScaleRect(
                        new Rectangle(e.MarginBounds.X, e.MarginBounds.Y, image.Width, image.Height),
                        e.MarginBounds, Geometry.ScaleFlags.ShrinkToFit);
                    e.Graphics.DrawImage(image, r);
                }
            }
            catch (Exception x)
            {
                Tracing.ErrorTrace("ChartPrintDocument.OnPrintPage2(), Error: {0}", x);
            }
            finally
            {
                e.Graphics.Restore(state);
            }
            e.HasMorePages = false;
        }
}
}
