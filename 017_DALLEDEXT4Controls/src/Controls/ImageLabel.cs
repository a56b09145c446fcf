/*
 * Draws an optional image followed by optional text, centred as a group, onto an off-screen bitmap
 * that is then copied to the screen in one step. The bitmap and its Graphics are created lazily on
 * the first paint and kept across paints. They are discarded when the client area grows beyond
 * them, so the next paint recreates them at the new size. Setting Image repaints at once, and
 * disposing the control also disposes the assigned image.
 */
#region REFERENCES
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

using DALLEDEX.APIPlus;
using DALLEDEX.T4Grid.Util;
using DALLEDEX.T4Grid.Types.Extensions;
#endregion

namespace DALLEDEX.T4Controls.Controls
{
  public class ImageLabel : Control
  {
    /// <summary>
    /// Horizontal gap in pixels between the image and the text; it is counted in the layout even
    /// when one of them is absent.
    /// </summary>
    public Int32 ImagePadding { get; set; } = 2;
    private StringFormat mStrFormat;

    private Image mImage = null;
    /// <summary>
    /// Back buffer sized to the client area when created; after the control shrinks it stays
    /// larger, and the excess is clipped when copied.
    /// </summary>
    private Bitmap mBackBuffer = null;
    private Graphics mBackBufferGraphics = null;

    #region CTOR / DTOR
    public ImageLabel()
    {
      if (!DesignMode)
      {
        SetStyle(ControlStyles.UserPaint | ControlStyles.ResizeRedraw | ControlStyles.AllPaintingInWmPaint, true);
      }

      mStrFormat = new StringFormat(StringFormat.GenericDefault)
      {
        Trimming = StringTrimming.None,
        Alignment = StringAlignment.Center,
        LineAlignment = StringAlignment.Center
      };

      // NoWrap and the Int32.MaxValue measuring width keep the text on one line.
      mStrFormat.FormatFlags |= (StringFormatFlags.FitBlackBox | StringFormatFlags.NoWrap | StringFormatFlags.NoClip);
    }

    protected override void Dispose(bool disposing)
    {
      base.Dispose(disposing);
      if (disposing)
      {
        if (!IsDisposed)
        {                 
          if (mImage != null)
          {
            mImage.Dispose();
            mImage = null;
          }

          if(mStrFormat != null)
          {
            mStrFormat.Dispose();
            mStrFormat = null;
          }

          if (mBackBufferGraphics != null)
          {
            mBackBufferGraphics.Dispose();
            mBackBufferGraphics = null;
          }

          if (mBackBuffer != null)
          {
            mBackBuffer.Dispose();
            mBackBuffer = null;
          }
        }
      }
    }
    #endregion

    #region PROPERTIES
 
    public Image Image
    {
      get { return mImage; }
      set
      {
        mImage = value;
        Refresh();
      }
    }

    #endregion

    #region EVENT HANDLERS

    protected override void OnSizeChanged(EventArgs e)
    {
      //Recreate graphics
      if (mBackBuffer != null && (mBackBuffer.Width < ClientSize.Width || mBackBuffer.Height < ClientSize.Height))
      {
        // Only growth beyond the buffer forces a rebuild, so shrinking reuses the existing bitmap.
        mBackBufferGraphics.Dispose();
        mBackBufferGraphics = null;
        mBackBuffer.Dispose();
        mBackBuffer = null;
      }
      base.OnSizeChanged(e);
    }


    /// <summary>
    /// At run time the whole background is painted in OnPaint, so nothing is drawn here outside the
    /// designer.
    /// </summary>
    protected override void OnPaintBackground(PaintEventArgs e)
    {
      if (DesignMode)
      {
        e.Graphics.Clear(SystemColors.AppWorkspace); // the color of the main area of the program in !designmode
      }
    }

    protected override void OnPaint(PaintEventArgs e)
    {
      if (IsDisposed)
        return;

      try
      {
        if (mBackBuffer == null)
        {
          // Creation fails for a zero client size; the paint is then skipped and retried on the
          // next one.
          mBackBuffer = new Bitmap(ClientSize.Width, ClientSize.Height, e.Graphics);
          mBackBufferGraphics = Graphics.FromImage(mBackBuffer);
        }
      }
      catch (Exception ex)
      {
        Tracing.ErrorTrace("ImageLabel.OnPaint(), Error creating back buffer with dimensions {0}x{1} Error: {2}", ClientSize.Width, ClientSize.Height, ex);
        return;
      }

      mBackBufferGraphics.PixelOffsetMode = PixelOffsetMode.Half;

      using (GraphicsCache gc = new GraphicsCache())
      {
          Theme theme = Theme.Instance;

          Brush b = gc.GetBrush(theme.Styles.FlatStyleDisplay.BackColor);
          mBackBufferGraphics.FillRectangle(b, ClientRectangle);

          //Prepare text/image rectangles
          RectangleF textBounds = RectangleF.Empty;
          RectangleF imgBounds = RectangleF.Empty;

          if (!string.IsNullOrEmpty(Text))
          {
              SizeF sz = mBackBufferGraphics.MeasureString(Text, Font, Int32.MaxValue, mStrFormat);
              textBounds = new RectangleF
              {
                  X = 0,
                  Y = 0,
                  Width = sz.Width,
                  Height = sz.Height
              };
          }

          if (mImage != null)
          {
              imgBounds = new RectangleF
              {
                  X = 0,
                  Y = 0,
                  Width = mImage.Width,
                  Height = mImage.Height
              };
          }

          //Resize image to optimal size. The image should only get smaller.
          var maxWidth = (float)ClientRectangle.Height;
          // With text, the image height is capped two pixels below the font height. Example:
          // client height 40, font height 16, a 32x32 image gives a limit of 14 and scale 0.4375,
          // so 14x14.
          if (!textBounds.IsEmpty && textBounds.Height > 0)
          {
              maxWidth = Math.Min(maxWidth, Font.Height - 2);
          }

          // Only images taller than the limit are scaled, keeping their aspect ratio; smaller ones
          // keep their natural size.
          if (imgBounds.Height > maxWidth)
          {
              var scale = maxWidth / imgBounds.Height;
              imgBounds = new RectangleF
              {
                  X = 0,
                  Y = 0,
                  Width = imgBounds.Width * scale,
                  Height = imgBounds.Height * scale
              };
          }

          //Align all items
          var combinedWidth = imgBounds.Width + ImagePadding + textBounds.Width;
          // When the group fits, it is centred. Example: width 200, image 14, padding 2, text 60
          // gives combined 76, image X 62 and text X 78.
          if (combinedWidth <= ClientRectangle.Width)
          {
              var arrayX = ClientRectangle.X + (ClientRectangle.Width - combinedWidth) / 2;
              imgBounds.X = arrayX;
              textBounds.X = imgBounds.Right + ImagePadding;
          }
          else
          {
              // When it does not fit, the image is pinned left and the text gets whatever width
              // remains, never below zero.
              imgBounds.X = ClientRectangle.X;
              textBounds.X = imgBounds.Right + ImagePadding;
              textBounds.Width = Math.Max(0, ClientRectangle.Right - textBounds.X);
          }

          imgBounds.Y = ClientRectangle.Y + (ClientRectangle.Height - imgBounds.Height) / 2;
          // Text taller than the client is cut to the client height; Y is rounded up to a whole
          // pixel.
          if (textBounds.Height <= ClientRectangle.Height)
              textBounds.Y = (float)Math.Ceiling(ClientRectangle.Y + (ClientRectangle.Height - textBounds.Height) / 2);
          else
          {
              textBounds.Height = ClientRectangle.Height;
              textBounds.Y = (float)Math.Ceiling(ClientRectangle.Y + (ClientRectangle.Height - textBounds.Height) / 2);
          }

          if (mImage != null)
          {
              mBackBufferGraphics.DrawImage(mImage, imgBounds);
          }

          if (!string.IsNullOrEmpty(Text) && !textBounds.IsEmpty)
          {
              mBackBufferGraphics.DrawStringInBounds(Text, Font, gc.GetBrush(theme.Styles.FlatStyleCheckedDisplay.FontColor), textBounds, mStrFormat);
          }

          // Copies the whole buffer at the origin in one call, so the visible control never shows
          // a half-drawn frame.
          e.Graphics.DrawImageUnscaled(mBackBuffer, 0, 0);
      }//GraphicsCache

    }
    #endregion

  }
}
