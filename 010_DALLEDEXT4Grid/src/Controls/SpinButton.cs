/*
 * Draws a two-part spin control and turns mouse presses into ButtonUp and ButtonDown events.
 * GetButtonAt splits the client area in half: top and bottom when Vertical, left and right
 * otherwise. The mouse handlers use that split to keep one display mode per half, which OnPaint
 * maps to theme colours. A press raises its event at once and starts a timer at 750 ms. Each tick
 * shortens the interval to 50 ms and repeats the event while a half is held. Releasing the button
 * or leaving the control clears the held half and stops the timer.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid;

namespace DALLEDEX.T4Grid.Controls
{
    public class SpinButton : System.Windows.Forms.Control
    {
        /// <summary>
        /// A Windows Forms timer, so its ticks, and the events they raise, run on the UI thread.
        /// </summary>
        private Timer mTimer;
        private ButtonOrientation mOrientation;
        /// <summary>
        /// The half that is currently held down; ticks raise events only while this is Up or Down.
        /// </summary>
        private ButtonType mCurrentButton = ButtonType.None;
        /// <summary>
        /// The visual state of each half (none, highlight or pressed), turned into colours by
        /// OnPaint.
        /// </summary>
        private ButtonMode mUpButtonMode = ButtonMode.None;
        private ButtonMode mDownpButtonMode = ButtonMode.None;

        public SpinButton()
        {
            this.mTimer = new Timer();
            this.mTimer.Tick += new EventHandler(OnTimerTick);
        }

        public event EventHandler ButtonUp;
        public event EventHandler ButtonDown;

        /// <summary>
        /// Setting it does not repaint; the new split applies at the next paint and hit test.
        /// </summary>
        public ButtonOrientation Orientation
        {
            get
            {
                return mOrientation;
            }
            set
            {
                mOrientation = value;
            }
        }

        /// <summary>
        /// Points exactly on the midline belong to Up. With a client height of 20 in Vertical mode,
        /// Y 10 is Up and Y 11 is Down. Otherwise the left half is Up and the right half is Down.
        /// </summary>
        private ButtonType GetButtonAt(Point pt)
        {
            if(!this.ClientRectangle.Contains(pt))
            {
                return ButtonType.None;
            }
            if(this.mOrientation==ButtonOrientation.Vertical)
            {
                if(pt.Y > this.ClientRectangle.Height/2)
                {
                    return ButtonType.Down;
                }
                else
                {
                    return ButtonType.Up;
                }
            }
            else
            {
                if(pt.X>(this.ClientRectangle.Width / 2))
                {
                    return ButtonType.Down;
                }
                else
                {
                    return ButtonType.Up;
                }
            }
        }
        protected override void OnMouseMove(MouseEventArgs e)
        {
            // Uses Cursor.Position converted to client coordinates rather than e.Location. The
            // hovered half becomes highlighted, which also replaces a pressed mode. Outside the
            // client area both modes stay as they were.
            System.Drawing.Point pt = Cursor.Position;
            pt = base.PointToClient(pt);
            ButtonType currentButton = this.GetButtonAt(pt);
            ButtonMode OldUpState = this.mUpButtonMode;
            ButtonMode OldDownpState  = this.mDownpButtonMode;
            if(currentButton == ButtonType.Up)
            {
                this.mUpButtonMode = ButtonMode.ButtonHighlight;
                this.mDownpButtonMode = ButtonMode.None;
            }
            else if(currentButton == ButtonType.Down)
            {
                this.mUpButtonMode = ButtonMode.None;
                this.mDownpButtonMode = ButtonMode.ButtonHighlight;
            }
            // Repaints only when a mode actually changed, so moving within one half causes no
            // redraw.
            if(this.mUpButtonMode != OldUpState || this.mDownpButtonMode != OldDownpState)
            {
                Refresh();
            }
        }
        protected override void OnMouseEnter(EventArgs e)
        {
            // Highlights the half under the cursor and always repaints, even if nothing changed.
            System.Drawing.Point pt = Cursor.Position;
            pt = base.PointToClient(pt);
            ButtonType currentButton = this.GetButtonAt(pt);
            if(currentButton == ButtonType.Up)
            {
                this.mUpButtonMode = ButtonMode.ButtonHighlight;
                this.mDownpButtonMode = ButtonMode.None;
            }
            else if(currentButton == ButtonType.Down)
            {
                this.mUpButtonMode = ButtonMode.None;
                this.mDownpButtonMode = ButtonMode.ButtonHighlight;
            }
            Refresh();
        }
        protected override void OnMouseLeave(EventArgs e)
        {
            // Clears every state and stops the timer, so auto-repeat ends as soon as the pointer
            // leaves, even while the button is held.
            this.mUpButtonMode = ButtonMode.None;
            this.mDownpButtonMode = ButtonMode.None;
            this.mCurrentButton = ButtonType.None;
            this.mTimer.Stop();
            Refresh();
        }
        protected override void OnMouseDown(MouseEventArgs e)
        {
            // The mouse button is not checked, so any button acts. The pressed half's event fires
            // immediately, before any repeat.
            ButtonType currentButton = this.GetButtonAt(e.Location);
            if(currentButton == ButtonType.Up)
            {
                this.mUpButtonMode = ButtonMode.ButtonDown;
                this.mDownpButtonMode = ButtonMode.None;
                this.mCurrentButton = ButtonType.Up;
                if(this.ButtonUp != null)
                {
                    this.ButtonUp(this, new EventArgs());
                }
            }
            else if(currentButton == ButtonType.Down)
            {
                this.mUpButtonMode = ButtonMode.None;
                this.mDownpButtonMode = ButtonMode.ButtonDown;
                this.mCurrentButton = ButtonType.Down;
                if(this.ButtonDown != null)
                {
                    this.ButtonDown(this, new EventArgs());
                }
            }
            Refresh();
            // The first repeat waits 750 ms; OnTimerTick then drops the interval to 50 ms.
            this.mTimer.Interval = 750;
            mTimer.Start();
            base.OnMouseDown(e);
        }
        protected override void OnMouseUp(MouseEventArgs e)
        {
            // Stops the timer before anything else so no further repeat fires. The released half
            // shows as highlighted if the pointer is still over it.
            mTimer.Stop();
            ButtonType currentButton = this.GetButtonAt(e.Location);
            if(currentButton == ButtonType.Up)
            {
                this.mUpButtonMode = ButtonMode.ButtonHighlight;
                this.mDownpButtonMode = ButtonMode.None;
            }
            else if(currentButton == ButtonType.Down)
            {
                this.mUpButtonMode = ButtonMode.None;
                this.mDownpButtonMode = ButtonMode.ButtonHighlight;
            }
            else
            {
                this.mUpButtonMode = ButtonMode.None;
                this.mDownpButtonMode = ButtonMode.None;
            }
            this.mCurrentButton = ButtonType.None;

            Refresh();
            base.OnMouseUp(e);
        }
        protected override void OnPaint(PaintEventArgs e)
        {
            // A half with no mode uses ButtonBackColor, a highlighted half uses
            // ButtonBackColorOver, and a pressed half uses ButtonBackColorDown.
            Color upClr = T4Grid.EditorThemeStyles.ButtonBackColor;
            Color downClr = T4Grid.EditorThemeStyles.ButtonBackColor;
            switch (mUpButtonMode)
            {
                case ButtonMode.ButtonHighlight:
                    upClr = T4Grid.EditorThemeStyles.ButtonBackColorOver;
                    break;
                case ButtonMode.ButtonDown:
                    upClr = T4Grid.EditorThemeStyles.ButtonBackColorDown;
                    break;
            }
            switch (mDownpButtonMode)
            {
                case ButtonMode.ButtonHighlight:
                    downClr = T4Grid.EditorThemeStyles.ButtonBackColorOver;
                    break;
                case ButtonMode.ButtonDown:
                    downClr = T4Grid.EditorThemeStyles.ButtonBackColorDown;
                    break;
            }
            using (Pen p = new Pen(T4Grid.EditorThemeStyles.ButtonBorderColor))
            {
                using (Brush textClr = new SolidBrush(T4Grid.EditorThemeStyles.ButtonTextColor))
                {
                    using (Brush upBrush = new SolidBrush(upClr))
                    {
                        using (Brush downBrush = new SolidBrush(downClr))
                        {
                            // The whole area is filled and outlined first, then each half is
                            // filled and outlined on top, and the arrows come last so they stay
                            // visible.
                            e.Graphics.FillRectangle(SystemBrushes.Control, this.ClientRectangle);
                            e.Graphics.DrawRectangle(p, this.ClientRectangle.X, this.ClientRectangle.Y, this.ClientRectangle.Width - 1, this.ClientRectangle.Height - 1);
                            Rectangle upButton;
                            Rectangle downButton;
                            Size triSize;
                            // Vertical mode uses a fixed 6×4 triangle. Otherwise the size comes
                            // from the width: for width 40, half is 20, minus 8 gives 12, so the
                            // triangle is 12×6.
                            if (this.mOrientation == ButtonOrientation.Vertical)
                            {
                                upButton = new Rectangle(this.ClientRectangle.X, this.ClientRectangle.Y, this.ClientRectangle.Width, this.ClientRectangle.Height / 2);
                                downButton = new Rectangle(this.ClientRectangle.X, this.ClientRectangle.Y + this.ClientRectangle.Height / 2, this.ClientRectangle.Width, this.ClientRectangle.Height / 2);
                                triSize = new Size(6, 4);
                            }
                            else
                            {
                                upButton = new Rectangle(this.ClientRectangle.X, this.ClientRectangle.Y, this.ClientRectangle.Width / 2 + 1, this.ClientRectangle.Height - 1);
                                downButton = new Rectangle(this.ClientRectangle.X + this.ClientRectangle.Width / 2, this.ClientRectangle.Y, this.ClientRectangle.Width / 2, this.ClientRectangle.Height);
                                float newSize = (float)this.ClientRectangle.Width * 0.5F;
                                newSize -= 8.0F;
                                triSize = new Size((int)newSize, (int)(newSize / 2));
                            }
                            Rectangle upArrowRect = new Rectangle(upButton.Left, upButton.Top, triSize.Width, triSize.Height);
                            Rectangle downArrowRect = new Rectangle(downButton.Left, downButton.Top, triSize.Width, triSize.Height);
                            // Centres each arrow box inside its half. For a vertical control 16
                            // wide and 20 high, the up half is 16×10 and the 6×4 box moves by (5,
                            // 3).
                            upArrowRect.Offset((upButton.Width - upArrowRect.Width) / 2, (upButton.Height - upArrowRect.Height) / 2);
                            downArrowRect.Offset((downButton.Width - downArrowRect.Width) / 2, (downButton.Height - downArrowRect.Height) / 2);

                            // The up triangle runs bottom-left, top-centre, bottom-right, so it
                            // points up. The down triangle runs top-left, bottom-centre,
                            // top-right, so it points down, with its first corner moved in by one
                            // pixel.
                            Point[] upArrow = { new Point(upArrowRect.Left, upArrowRect.Bottom), new Point(upArrowRect.Left + (int)(upArrowRect.Width / 2), upArrowRect.Top), new Point(upArrowRect.Right, upArrowRect.Bottom) };
                            Point[] dnArrow = { new Point(downArrowRect.Left + 1, downArrowRect.Top + 1), new Point(downArrowRect.Left + (int)(downArrowRect.Width / 2), downArrowRect.Bottom), new Point(downArrowRect.Right, downArrowRect.Top) };

                            e.Graphics.FillRectangle(upBrush, upButton);
                            e.Graphics.DrawRectangle(p, upButton.X, upButton.Y, upButton.Width - 1, upButton.Height);
                            e.Graphics.FillRectangle(downBrush, downButton);
                            e.Graphics.DrawRectangle(p, downButton.X, downButton.Y, downButton.Width - 1, downButton.Height - 1);
                            e.Graphics.FillPolygon(textClr, upArrow);
                            e.Graphics.FillPolygon(textClr, dnArrow);
                        }
                    }
                }
            }
        }


        private void OnTimerTick(object sender, EventArgs e)
        {
            // Setting 50 ms on every tick gives one 750 ms delay, then repeats about every 50 ms.
            // With no half held, the tick stops the timer instead of raising an event.
            mTimer.Interval = 50;
            if (mCurrentButton == ButtonType.Up)
            {
                if (this.ButtonUp != null)
                {
                    this.ButtonUp(this, new EventArgs());
                }
            }
            else if (mCurrentButton == ButtonType.Down)
            {
                if (this.ButtonDown != null)
                {
                    this.ButtonDown(this, new EventArgs());
                }
            }
            else
            {
                mTimer.Stop();
            }
        }

    }
}
