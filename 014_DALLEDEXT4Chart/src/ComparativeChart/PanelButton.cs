/*
 * Draws a small rounded button whose gradient background depends on its state, with an optional
 * image centered on it, and answers hit tests against where it was last drawn. Paint records the
 * rectangle it drew into, so HitTest reflects the latest Paint. Before any Paint the bounds are
 * empty and every test fails. The button owns its image and disposes it in Dispose.
 */
using System;
using System.Linq;
using System.Drawing;
using DALLEDEX.T4Chart.Util;
using System.Drawing.Drawing2D;

namespace DALLEDEX.T4Chart.ComparativeChart {
   internal class PanelButton :IDisposable
{
      public enum PanelButtonState { Disabled, Enabled, Active, MouseOver }

      private readonly object mID;
      private Image mImage;
      private PanelButtonState mState = PanelButtonState.Enabled;
      private RectangleF mBounds  = RectangleF.Empty;

      public PanelButton(object id, Image img)
      {
         mID = id;
         mImage = img;
      }

      public void Dispose()
      {
         // The null check and the clearing of the field let Dispose be called more than once.
         if (mImage != null)
         {
            mImage.Dispose();
            mImage = null;
         }
      }

      public object Id
      { get { return mID; } }

      public PanelButtonState State
      {
         get { return mState; }
         set { mState = value; }
      }

      public void Paint(Graphics g, RectangleF rect)
      {
         // The caller's graphics settings are restored in finally, even when drawing fails; render
         // errors are traced and not rethrown.
         GraphicsState state = g.Save();
         try
         {
            // draw button
            int radius = 2;
            using (DisposableCollection cleanup = new DisposableCollection())
            {
               GraphicsPath path = DrawingUtil.CreateRoundedRectanglePath(rect, radius);
               
               Brush brshBkgnd = null;
               switch (mState)
               {
                  case PanelButtonState.Enabled:
                     brshBkgnd = new LinearGradientBrush(rect, Color.White, SystemColors.Control, -90);
                     break;
                  case PanelButtonState.Disabled:
                     brshBkgnd = new LinearGradientBrush(rect, SystemColors.Control, SystemColors.Control, -90);
                     break;
                  case PanelButtonState.Active:
                     brshBkgnd = new LinearGradientBrush(rect, Color.White, Color.LightSteelBlue, -90);
                     break;
                  case PanelButtonState.MouseOver:
                     brshBkgnd = new LinearGradientBrush(rect, Color.LightGray, Color.White, -90);
                     break;
               }
               // The brush is registered so it is disposed when the using block ends.
               cleanup.Add(brshBkgnd as IDisposable);
               g.FillPath(brshBkgnd, path);
               g.DrawPath(Pens.Gray, path);

               if (mImage != null)
               {
                  // Centers the image at its own pixel size without scaling: a 40-wide rect at
                  // Left 10 with a 16-wide image puts it at x = 10 + 12 = 22.
                  Point imgpt = new Point((int)(rect.Left + (rect.Width-mImage.Width)/2.0f), (int)(rect.Y + rect.Height/2.0f - mImage.Height/2.0f));
                  g.DrawImageUnscaled(mImage, imgpt);
               }

               // Set only after drawing succeeds; a failed paint keeps the previous bounds.
               mBounds = rect;
            }         
         }
         catch(Exception ex)
         { Tracing.ErrorTrace("PanelButton.Paint(), Render error: {0}", ex); }
         finally
         { g.Restore(state); }
      }
      
      /// <summary>
      /// Tests against the last painted rectangle; points on its right or bottom edge fall outside,
      /// per RectangleF.Contains.
      /// </summary>
      public bool HitTest(int x, int y)
      { return mBounds.Contains(x, y); }
   }
}
