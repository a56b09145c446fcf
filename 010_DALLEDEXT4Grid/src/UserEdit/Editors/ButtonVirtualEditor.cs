/*
 * A grid cell button that has no control of its own. The grid reports mouse presses and releases
 * for a cell, and a press and release on the same cell become one call of the click delegate with
 * ClickValue. The only mouse state is the recorded press cell. SetMouseUp and ClearMouseState
 * reset it, and Paint reads it together with the current buttons and pointer to choose the normal,
 * hover or pressed look. PaintButton is static, so the look can also be drawn without an instance;
 * it lays out text, an image or both inside the cell rectangle.
 */
using static DALLEDEX.T4Grid.T4Grid;
using DALLEDEX.T4Grid.Util;
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

namespace DALLEDEX.T4Grid.UserEdit.Editors;

// **********************************************
// Class ButtonVirtualEditor
// **********************************************

internal class ButtonVirtualEditor
{
    #region "enum ButtonMode"

    /// <summary>
    /// Chooses the colour pair in PaintButton; None keeps the default border and background
    /// colours.
    /// </summary>
    public enum ButtonMode
    {
        None = 0,
        ButtonHighlight = 1,
        ButtonDown = 2
    }

    #endregion

    internal string Text { get; } = string.Empty;
    private ButtonValue.ButtonClickEventHandler mSetDelegate;

    public ButtonVirtualEditor(
        Image image,
        string buttontext,
        ButtonValue.ButtonClickEventHandler setdelegate,
        object buttonvalue)
    {
        Image = image;
        Text = buttontext;
        ClickValue = buttonvalue;
        mSetDelegate = setdelegate;
    }

    internal Image Image { get; }

    internal object ClickValue { get; }

    private GridRow mMouseDownGridRow;

    private GridColumn mMouseDownGridColumn;

    /// <summary>
    /// Records the cell under the press. If either row or column is null, both are cleared, so a
    /// press outside a cell can never later count as a click.
    /// </summary>
    public void SetMouseDown(GridRow row, GridColumn col, Point mousepos)
    {
        if (row != null && col != null)
        {
            mMouseDownGridRow = row;
            mMouseDownGridColumn = col;
        }
        else
        {
            mMouseDownGridRow = null;
            mMouseDownGridColumn = null;
        }
    }

    /// <summary>
    /// Fires the delegate only when the release lands on the cell recorded by SetMouseDown,
    /// comparing the row with Equals and the column by reference. The recorded cell is cleared
    /// afterwards in every case, so each press yields at most one click.
    /// </summary>
    public void SetMouseUp(GridRow row, GridColumn col, Point mousepos)
    {
        if (row != null && col != null)
        {
            if (row.Equals(mMouseDownGridRow) && col == mMouseDownGridColumn)
            {
                // Exceptions from the click handler are written to the trace and swallowed, so
                // they do not escape into the grid's mouse handling.
                try
                {
                    if (mSetDelegate != null)
                    {
                        mSetDelegate.Invoke(ClickValue);
                    }
                }
                catch (Exception e)
                {
                    Tracing.ErrorTrace("ButtonVirtualEditor.SetMouseUp(), Delegate threw exception: {0}",
                                       e);
                }
            }
        }

        mMouseDownGridRow = null;
        mMouseDownGridColumn = null;
    }

    public void ClearMouseState()
    {
        mMouseDownGridRow = null;
        mMouseDownGridColumn = null;
    }

    /// <summary>
    /// True between a press on a cell and the next release or ClearMouseState.
    /// </summary>
    public bool HasMouse => mMouseDownGridRow != null && mMouseDownGridColumn != null;

    public void Paint(Graphics g, GraphicsCache gc, Rectangle cellrect, Style style, Font basefont, Point mousept,
                      MouseButtons buttons)
    {
        var rect = cellrect;

        var buttonmode = ButtonMode.None;
        // Exact comparison: the pressed look needs the left button alone, so left plus another
        // button counts as not pressed.
        var leftbuttondown = buttons == MouseButtons.Left;


        // The pressed look depends only on a recorded press, not on the pointer still being inside
        // the cell.
        if (leftbuttondown && mMouseDownGridRow != null && mMouseDownGridColumn != null)
        {
            buttonmode = ButtonMode.ButtonDown;
        }
        else if (buttons == MouseButtons.None && rect.Contains(mousept))
        {
            // Hover applies only when no button is held and the pointer is inside the cell.
            buttonmode = ButtonMode.ButtonHighlight;
        }

        var font = gc.GetFont(style, basefont);

        PaintButton(g, rect, font, Text, Image, buttonmode);
    }

    public static void PaintButton(Graphics g, Rectangle rect, Font font, string buttontext, Image buttonimage,
                                   ButtonMode buttonmode)
    {
        var fgcolor = EditorThemeStyles.ButtonBorderColor;
        var bgcolor = EditorThemeStyles.ButtonBackColor;

        switch (buttonmode)
        {
            case ButtonMode.ButtonHighlight:
                fgcolor = EditorThemeStyles.ButtonBorderColorActive;
                bgcolor = EditorThemeStyles.ButtonBackColorOver;
                break;
            case ButtonMode.ButtonDown:
                fgcolor = EditorThemeStyles.ButtonBorderColorActive;
                bgcolor = EditorThemeStyles.ButtonBackColorDown;
                break;
        }

        // The state is saved before clipping and restored in the finally block, so the clip does
        // not carry over to the caller, even on the early returns or an exception.
        var gs = g.Save();
        try
        {
            // Clips one pixel in from each edge, so the background fill below only shows inside
            // that inset.
            g.SetClip(new Rectangle(rect.X + 1, rect.Y + 1, rect.Width - 2, rect.Height - 2), CombineMode.Replace);

            // Pens, brushes and string formats are added to the collection so they are disposed
            // when the block exits, including on the early returns.
            using (var disposer = new DisposableCollection())
            {
                var fgpen = new Pen(fgcolor);
                disposer.Add(fgpen);

                var bgbrush = new SolidBrush(bgcolor);
                disposer.Add(bgbrush);

                var fgbrush = new SolidBrush(EditorThemeStyles.ButtonTextColor);
                disposer.Add(fgbrush);

                var shadowbrush = new SolidBrush(EditorThemeStyles.ButtonTextShadowColor);
                disposer.Add(shadowbrush);

                g.FillRectangle(bgbrush, rect);

                Rectangle fgrect;

                // DrawRectangle covers Width + 1 pixels, so Width - 3 puts the border exactly on
                // the clip's edge: for X = 0 and Width = 20, the clip spans x 1 to 18 and so does
                // the border.
                fgrect = new Rectangle(rect.X + 1, rect.Y + 1, rect.Width - 3, rect.Height - 3);
                g.DrawRectangle(fgpen, fgrect.X, fgrect.Y, fgrect.Width, fgrect.Height);

                // There are three layouts, chosen by which of image and text are given; with
                // neither, only the background and border are drawn.
                if (buttonimage == null && !string.IsNullOrEmpty(buttontext))
                {
                    //// Draw text only

                    var sf = new StringFormat(StringFormat.GenericDefault);
                    sf.Alignment = StringAlignment.Center;
                    sf.LineAlignment = StringAlignment.Center;
                    sf.Trimming = StringTrimming.None;
                    sf.FormatFlags = sf.FormatFlags | StringFormatFlags.NoWrap;
                    disposer.Add(sf);

                    if (EditorThemeStyles.ButtonDisplayTextShadow)
                    {
                        // The shadow is drawn only in the hover and pressed states; otherwise
                        // control falls through to the plain draw below.
                        if (buttonmode == ButtonMode.ButtonHighlight || buttonmode == ButtonMode.ButtonDown)
                        {
                            // Draw Shadow Text
                            var textrect = rect;
                            // The shadow sits one pixel below the cell rectangle. The foreground
                            // is then moved up two and left two from it, ending one pixel above
                            // and two pixels left of the plain position.
                            textrect.Offset(0, 1);
                            g.DrawString(buttontext, font, shadowbrush, textrect, sf);

                            // Draw Foreground Text
                            textrect.Offset(-2, -2);
                            g.DrawString(buttontext, font, fgbrush, textrect, sf);

                            return;
                        }
                    }

                    g.DrawString(buttontext, font, fgbrush, rect, sf);
                }
                else if (buttonimage != null && string.IsNullOrEmpty(buttontext))
                {
                    //// Draw image only

                    float sizewthout = rect.Height - 3;
                    // Shrinks the image to fit the height minus 3 but never enlarges it: a 32 by
                    // 32 image in a 19 pixel tall cell gets scale 16/32 = 0.5 and is drawn 16 by
                    // 16, centred.
                    var scale = Math.Min(1.0f, sizewthout / buttonimage.Height);

                    var imgsize = new RectangleF(0, 0, scale * buttonimage.Width, scale * buttonimage.Height);
                    imgsize.Offset(rect.X + rect.Width / 2.0f - imgsize.Width / 2.0f,
                                   rect.Y + rect.Height / 2.0f - imgsize.Height / 2.0f);
                    g.DrawImage(buttonimage, imgsize);
                }
                else if (buttonimage != null && !string.IsNullOrEmpty(buttontext))
                {
                    //// Draw Image and text

                    float sizewthout = rect.Height - 3;
                    var scale = Math.Min(1.0f, sizewthout / buttonimage.Height);

                    var imgsize = new RectangleF(0, 0, scale * buttonimage.Width, scale * buttonimage.Height);

                    // Measure Text
                    var sf = new StringFormat(StringFormat.GenericDefault);
                    sf.Alignment = StringAlignment.Near;
                    sf.LineAlignment = StringAlignment.Center;
                    sf.Trimming = StringTrimming.None;
                    sf.FormatFlags = sf.FormatFlags | StringFormatFlags.NoWrap;
                    disposer.Add(sf);

                    var textsize = g.MeasureString(buttontext, font, int.MaxValue, sf);

                    // Create button size
                    var buttonsize = new RectangleF(0, 0, imgsize.Width + font.Height / 2 + textsize.Width, rect.Height);
                    // The image, a gap of half the font height (integer division) and the measured
                    // text are centred as one block. An image 16 wide, font height 14 and text 50
                    // wide give width 73, so in a cell at X 0 of width 100 the block starts at
                    // 13.5.
                    buttonsize.Offset(
                        rect.X + rect.Width / 2.0f - buttonsize.Width / 2.0f,
                        rect.Y + rect.Height / 2.0f - buttonsize.Height / 2.0f);

                    // Set image offset
                    imgsize.Offset(buttonsize.X,
                                   rect.Y + rect.Height / 2.0f - imgsize.Height / 2.0f);

                    // Draw image
                    g.DrawImage(buttonimage, imgsize);

                    // Create text size
                    var textrect = new RectangleF(0, 0, buttonsize.Width, rect.Height);
                    // The text starts after the image and the gap, at 36.5 in that example.
                    // Because buttonsize has the cell's height, the vertical offset is zero and
                    // the text rectangle's top stays at the cell's top.
                    textrect.Offset(buttonsize.X + imgsize.Width + font.Height / 2,
                                    rect.Y + rect.Height / 2.0f - buttonsize.Height / 2.0f);

                    // Draw Text

                    if (EditorThemeStyles.ButtonDisplayTextShadow)
                    {
                        if (buttonmode == ButtonMode.ButtonHighlight || buttonmode == ButtonMode.ButtonDown)
                        {
                            // Draw Shadow Text
                            textrect.Offset(0, 1);
                            g.DrawString(buttontext, font, shadowbrush, textrect, sf);

                            // Draw Foreground Text
                            textrect.Offset(-2, -2);
                            g.DrawString(buttontext, font, fgbrush, textrect, sf);

                            return;
                        }
                    }

                    g.DrawString(buttontext, font, fgbrush, textrect, sf);
                }
            }
        }
        catch (Exception e)
        {
            // Drawing errors are traced and swallowed, so one failing cell does not abort the
            // grid's paint.
            Tracing.ErrorTrace("ButtonVirtualEditor.PaintButton(), Error: {0}", e);
        }
        finally
        {
            g.Restore(gs);
        }
    }
}
