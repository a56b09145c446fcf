/*
 * Draws a plain strip: a light yellow fill with a black outline over the given rectangle, at a
 * fixed height.
 */
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;


namespace DALLEDEX.T4Chart.MarketProfile.Scales
{
    internal sealed class Timeline 
    {
        float mHeight = 10.0f;

        public Timeline()
        {
        }

        public void Paint(Graphics g, RectangleF rect)
        {
            using (DisposableCollection disposables = new DisposableCollection())
            {
                g.FillRectangle(Brushes.LightYellow, rect);
                g.DrawRectangle(Pens.Black, rect.X, rect.Y, rect.Width, rect.Height);
            }
        }

        /// <summary>
        /// Always 10 pixels; nothing in this class changes it.
        /// </summary>
        public float Height
        {
            get { return mHeight; }
        }
    }
}
