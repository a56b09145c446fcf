/*
 * Provides a grid cell editor made of a text area and a small "..." button that opens a popup
 * form, which a subclass builds through OnCreatePopupForm. OpenPopup detaches the open triggers,
 * seeds the form with the current value and subscribes to its ValueUpdated and FormClosing events.
 * While the popup is open, updates flow back through pf_ValueUpdated into the display and
 * EditorValueChanged. On close, a close handler takes the form's value if it was accepted or
 * restores the value captured by SetEditorValue, raises PopupClosed and CommitEditor, and queues
 * EnableButtons. SetEditorValue must run before OpenPopup so that a cancelled popup reverts to the
 * cell's value.
 */
using static DALLEDEX.T4Grid.T4Grid;
using System;
using System.Windows.Forms;
using System.Drawing;
using DALLEDEX.T4Grid.Util;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.UserEdit.Editors;

namespace DALLEDEX.T4Grid.UserEdit.Editors
{
    /// <summary>
    /// Subclasses supply only the popup form. Value tracking, layout, painting and the Enter/Escape
    /// key mapping are all handled here.
    /// </summary>
    public abstract class PopupEditor : UserControl, IGridEditor, IGridEditorEvents, IPopupEditor
    {
        /// <summary>
        /// Value as last passed to SetEditorValue. It is copied back into mEditorValue when a popup
        /// closes without an Accepted result.
        /// </summary>
        private object mOrigValue = null;
        /// <summary>
        /// Value returned by GetEditorValue. It changes on every ValueUpdated from the popup and
        /// again when the popup closes.
        /// </summary>
        private object mEditorValue = null;
        /// <summary>
        /// Non-null only while a popup opened by OpenPopup is showing. The close handlers clear it
        /// first, so it also tells mPopupHelper_PopupClosed whether this close has already been
        /// handled.
        /// </summary>
        private Form mPopupForm = null;
        private System.ComponentModel.IContainer components = null;
        protected CellTextDisplay textBox1;
        protected PopupButton button1;

        /// <summary>
        /// Event raised when the editor value has been changed.
        /// </summary>
        public event EventHandler EditorValueChanged;

        /// <summary>
        /// Event raised when the editor wishes to commit the edit value.
        /// </summary>
        public event EventHandler CommitEditor;

        /// <summary>
        /// Event raised when the editor wishes to cancel the edit value.
        /// </summary>
        public event EventHandler CancelEditor;

        /// <summary>
        /// Event raised when the popup editor has launched the popup form.
        /// </summary>
        public event PopupEventHandler ShowPopup;

        /// <summary>
        /// Event raised when the popup editor has closed the popup form.
        /// </summary>
        public event EventHandler PopupClosed;

        /// <summary>
        /// Called on each OpenPopup to build a new popup form; returning null opens nothing. A form
        /// implementing IPopupEditorForm is seeded with the current value and can push updates
        /// back. Any other form only triggers the close events and leaves the value unchanged.
        /// </summary>
        protected abstract Form OnCreatePopupForm();

        /// <summary>
        /// Opens the popup attached to this control.
        /// </summary>
        public void OpenPopup()
        {
            // Detached first so that another press on the button cannot start a second popup while
            // this one is built and shown. The close handlers re-attach the triggers through
            // EnableButtons.
            DisableButtons();

            Form popupForm = CreatePopupForm();
            if (popupForm != null)
            {
                // Screen position of the text area's bottom-left corner, so the popup appears
                // directly below the text. For example, a text area at (1,1) with height 25 gives
                // client point (1,26) before conversion.
                Point p = PointToScreen(new Point(textBox1.Left, textBox1.Bottom));

                // Raised before the form is shown, so subscribers can adjust the popup form first.
                if (ShowPopup != null)
                    ShowPopup(this, new PopupEventArgs(popupForm));

                // Recorded before the form is shown, so ClosePopup can reach it and the close
                // handlers know that a popup is in progress.
                mPopupForm = popupForm;
                PopupHelper.ShowPopup(FindForm(), popupForm, p, new EventHandler<PopupHelper.PopupClosedEventArgs>(mPopupHelper_PopupClosed));
            }
        }

        /// <summary>
        /// Closes the popup, if it is currently open.
        /// </summary>
        public void ClosePopup()
        {
            // Does nothing when no popup is open. Value handling happens in the close handlers,
            // not here.
            if (mPopupForm != null)
            {
                PopupHelper.ClosePopup(mPopupForm);
            }
        }

        /// <summary>
        /// Tracks whether button1_ButtonDown is currently attached, so EnableButtons and
        /// DisableButtons never attach or detach it twice. It starts true because the constructor
        /// attaches the handler.
        /// </summary>
        private bool mButtonsEnabled = true;

        /// <summary>
        /// Constructor.
        /// </summary>
        public PopupEditor()
        {            
            InitializeComponent();
            button1.ButtonDown += new EventHandler(button1_ButtonDown);
            // Lets OnCustomDisplayText replace the text shown for the current value.
            textBox1.CustomDisplayText += new EventHandler<CellTextDisplay.CustomDisplayTextEventArgs>(textBox1_CustomDisplayText);
        }

        /// <summary>
        /// This method is called to create the text that will be displayed for
        /// the editor value.  The default implementation returns the default display text.
        /// </summary>
        /// <param name="editorValue">Value that will be displayed.</param>
        /// <param name="displayText">Default display text</param>
        protected virtual string OnCustomDisplayText(object editorValue, string displayText)
        {
            // Subclasses override this to format the value. If the override throws,
            // textBox1_CustomDisplayText catches and traces the exception, and the default text
            // stays.
            return displayText;
        }

        /// <summary>
        /// Called by pf_ValueUpdated after mEditorValue changes. It sets the text from ToString
        /// (null gives an empty string), which the CustomDisplayText hook can still reformat. It
        /// then raises EditorValueChanged so listeners see the value while the popup is still open.
        /// </summary>
        protected void EditValueChange()
        {
            // Update display text
            if (mEditorValue != null)
            {
                textBox1.Text = mEditorValue.ToString();
            }
            else
                textBox1.Text = "";

            // Raise EditorValueChanged event
            if (EditorValueChanged != null)
                EditorValueChanged(this, EventArgs.Empty);
        }

        /// <summary>
        /// OnSizeChanged event.
        /// </summary>
        /// <param name="e">Event args.</param>
        protected override void OnSizeChanged(EventArgs e)
        {
            base.OnSizeChanged(e);

            // Augment size of text area to full control minus button
            int buttonSize = Math.Min(30, this.Height);
            // The button takes the right end at full height and is at most 30 pixels wide.
            // Example: a 224 by 27 client area gives buttonSize 27 and a button at x 197. The text
            // area is then 195 wide and 25 high at (1,1), leaving one pixel around the text and
            // one before the button.
            button1.Width = buttonSize;
            button1.Height = this.ClientRectangle.Height;
            button1.Location = new Point(this.ClientRectangle.Right - buttonSize, this.ClientRectangle.Top);


            // Set position and size of text area
            textBox1.Width = this.ClientRectangle.Width - buttonSize - 2;
            textBox1.Location = new Point(1, 1);
            textBox1.Height = this.ClientRectangle.Height - 2;
        }

        /// <summary>
        /// OnKeyDown event.
        /// </summary>
        /// <param name="e">Event args.</param>
        protected override void OnKeyDown(KeyEventArgs e)
        {
            // KeyData includes modifier keys, so only an unmodified Enter or Escape matches.
            // Shift+Enter, for example, raises neither event.
            if (e.KeyData == Keys.Return)
            {
                if (CommitEditor != null)
                    CommitEditor(this, new EventArgs());
            }
            else if (e.KeyData == Keys.Escape)
            {
                if (CancelEditor != null)
                    CancelEditor(this, new EventArgs());
            }

            // Base handling still runs after the editor's own events, so KeyDown subscribers also
            // see the key.
            base.OnKeyDown(e);
        }

        protected override void OnPaintBackground(PaintEventArgs pevent)
        {
            // The base background is not painted. The whole control is cleared with a theme color,
            // which differs when the control is disabled.
            if (Enabled)
                pevent.Graphics.Clear(EditorThemeStyles.EditorBackColor);
            else
                pevent.Graphics.Clear(EditorThemeStyles.EditorDisabledBackColor);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);

            using (DisposableCollection disposables = new DisposableCollection())
            {
                // The pen is added to the DisposableCollection scoped by the using block instead
                // of being disposed on its own.
                Pen borderPen = new Pen(EditorThemeStyles.EditorBorderColor);
                disposables.Add(borderPen);
                // Width and height are reduced by one because DrawRectangle covers one pixel
                // beyond them. A 224-pixel-wide control gets a border from x 0 to 223, inside the
                // client area.
                e.Graphics.DrawRectangle(
                    borderPen,
                    this.ClientRectangle.X,
                    this.ClientRectangle.Y,
                    this.ClientRectangle.Width - 1,
                    this.ClientRectangle.Height - 1);
            }
        }

        /// <summary>
        /// ButtonDown fires on press, not on release, so the popup opens as soon as the button goes
        /// down.
        /// </summary>
        private void button1_ButtonDown(object sender, EventArgs e)
        {
            OpenPopup();
        }

        private void textBox1_CustomDisplayText(object sender, CellTextDisplay.CustomDisplayTextEventArgs e)
        {
            // Formatting errors are traced instead of passed on, and in that case the text keeps
            // the value it arrived with.
            try
            {
                if (mEditorValue != null)
                {
                    e.Text = OnCustomDisplayText(mEditorValue, e.Text);
                }
                else
                {
                    // A null value displays as empty without calling OnCustomDisplayText.
                    e.Text = "";
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("PopupEditor.textBox1_CustomDisplayText(), Error: {0}", ex);
            }
        }

        private void textBox1_Click(object sender, EventArgs e)
        {
            OpenPopup();
        }

        private void textBox1_CancelEditor(object sender, EventArgs e)
        {
            if (CancelEditor != null)
                CancelEditor(this, new EventArgs());
        }

        private void textBox1_CommitEditor(object sender, EventArgs e)
        {
            if (CommitEditor != null)
                CommitEditor(this, new EventArgs());
        }

        #region Public interface

        /// <summary>
        /// Gets or sets text alignment for editor.
        /// </summary>
        public TextAlignment TextAlignment
        {
            // Forwarded to the text area; the editor keeps no copy of its own.
            get { return textBox1.TextAlignment; }
            set { textBox1.TextAlignment = value; }
        }

        #endregion

        /// <summary>
        /// Handles a close reported by PopupHelper, and the order of steps matters. Clearing
        /// mPopupForm first makes any later close call return early. Handlers are unhooked before
        /// the value is read, so no further ValueUpdated reaches this editor. The value is settled
        /// before PopupClosed and CommitEditor are raised, so their listeners see the final value.
        /// </summary>
        private void mPopupHelper_PopupClosed(object sender, PopupHelper.PopupClosedEventArgs e)
        {
            // Nothing more to do when f_FormClosing has already handled this close.
            if (mPopupForm == null)
                return;

            mPopupForm = null;

            Form popup = e.Popup;
            if (popup != null)
            {
                popup.FormClosing -= new FormClosingEventHandler(f_FormClosing);

                // A plain Form without IPopupEditorForm leaves mEditorValue as it was.
                IPopupEditorForm pf = popup as IPopupEditorForm;

                if (pf != null)
                {
                    pf.ValueUpdated -= new EventHandler(pf_ValueUpdated);

                    // Take the edited value
                    if (pf.PopupResult == PopupResult.Accepted)
                        mEditorValue = pf.GetValue();
                    else
                        mEditorValue = mOrigValue;
                }
            }

            // Raise PopupClosed event
            if (PopupClosed != null)
                PopupClosed(this, new EventArgs());

            // Raise CommitEditor event
            if (CommitEditor != null)
                CommitEditor(this, new EventArgs());

            // Because MouseEvent doesn't always come through to us on this or our child, already re-enable the buttons
            // very asynchronously.  This prevents an unintended open from happening.
            if (IsHandleCreated)
                BeginInvoke(new MethodInvoker(EnableButtons));
        }

        /// <summary>
        /// Handles the popup form's own FormClosing. It clears mPopupForm unconditionally, so once
        /// it has run, mPopupHelper_PopupClosed finds the field null and returns early. If that
        /// handler runs first instead, it detaches this one from the form, so one close is
        /// processed by only one path.
        /// </summary>
        private void f_FormClosing(object sender, FormClosingEventArgs e)
        {
            mPopupForm = null;
            Form popup = sender as Form;
            if (popup != null)
            {
                popup.FormClosing -= new FormClosingEventHandler(f_FormClosing);

                IPopupEditorForm pf = popup as IPopupEditorForm;

                if (pf != null)
                {
                    pf.ValueUpdated -= new EventHandler(pf_ValueUpdated);

                    // Take the edited value
                    if (pf.PopupResult == PopupResult.Accepted)
                        mEditorValue = pf.GetValue();
                    else
                        mEditorValue = mOrigValue;
                }
            }

            // Raise PopupClosed event
            if (PopupClosed != null)
                PopupClosed(this, new EventArgs());

            // Raise CommitEditor event
            if (CommitEditor != null)
                CommitEditor(this, new EventArgs());

            // Because MouseEvent doesn't always come through to us on this or our child, already re-enable the buttons
            // very asynchronously.  This prevents an unintended open from happening.
            if (IsHandleCreated)
                BeginInvoke(new MethodInvoker(EnableButtons));
        }

        /// <summary>
        /// Sets the value for the editor.
        /// </summary>
        /// <param name="val">Value.</param>
        public void SetEditorValue(object val)
        {
            // Both fields start equal. mOrigValue stays fixed until the next call and is what a
            // popup closed without Accepted reverts to. No EditorValueChanged is raised here.
            mOrigValue = val;
            mEditorValue = val;

            if (mEditorValue != null)
                textBox1.Text = mEditorValue.ToString();
            else
                textBox1.Text = "";
        }

        /// <summary>
        /// Gets the value from the editor.
        /// </summary>
        /// <returns>Value.</returns>
        public object GetEditorValue()
        {
            // Reflects live popup updates, not only the value passed to SetEditorValue.
            return mEditorValue;
        }

        /// <summary>
        /// Gets Control for the editor.
        /// </summary>
        public Control Control
        {
            get { return this; }
        }

        #region Private methods

        /// <summary>
        /// Wraps OnCreatePopupForm and hooks FormClosing on every form. An IPopupEditorForm is
        /// seeded with the current value before ValueUpdated is subscribed, so anything raised
        /// during SetValue is not reported back.
        /// </summary>
        private Form CreatePopupForm()
        {
            Form popupForm = OnCreatePopupForm();
            if (popupForm != null)
            {
                popupForm.FormClosing += new FormClosingEventHandler(f_FormClosing);

                IPopupEditorForm pf = popupForm as IPopupEditorForm;
                if (pf != null)
                {
                    pf.SetValue(mEditorValue);
                    pf.ValueUpdated += new EventHandler(pf_ValueUpdated);
                }
            }
            return popupForm;
        }

        /// <summary>
        /// The sender is cast again so the value is read from the form that reported it; senders of
        /// other types are ignored.
        /// </summary>
        private void pf_ValueUpdated(object sender, EventArgs e)
        {
            IPopupEditorForm pf = sender as IPopupEditorForm;
            if (pf != null)
            {
                mEditorValue = pf.GetValue();
                EditValueChange();
            }
        }

        /// <summary>
        /// Queued by the close handlers through BeginInvoke. It re-attaches the button press and
        /// the text area click as triggers for OpenPopup.
        /// </summary>
        private void EnableButtons()
        {
            if (!mButtonsEnabled)
            {
                button1.ButtonDown += new EventHandler(button1_ButtonDown);
                textBox1.Click += new EventHandler(textBox1_Click);
                mButtonsEnabled = true;
            }
        }

        /// <summary>
        /// Calling it again while already disabled changes nothing.
        /// </summary>
        private void DisableButtons()
        {
            if (mButtonsEnabled)
            {
                button1.ButtonDown -= new EventHandler(button1_ButtonDown);
                textBox1.Click -= new EventHandler(textBox1_Click);
                mButtonsEnabled = false;
            }
        }

        #endregion

        #region Component Designer generated code

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            // Unhooked before disposal so the text area keeps no delegate pointing back at this
            // editor.
            textBox1.CustomDisplayText -= new EventHandler<CellTextDisplay.CustomDisplayTextEventArgs>(textBox1_CustomDisplayText);
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// The positions and sizes set here are replaced by OnSizeChanged once the control's size
        /// is applied.
        /// </summary>
        private void InitializeComponent()
        {
            this.textBox1 = new CellTextDisplay();
            this.button1 = new PopupButton();
            this.SuspendLayout();
            // 
            // textBox1
            // 
            this.textBox1.BackColor = System.Drawing.SystemColors.Window;
            this.textBox1.Location = new System.Drawing.Point(12, 1);
            this.textBox1.Name = "textBox1";
            this.textBox1.Size = new System.Drawing.Size(165, 13);
            this.textBox1.TabIndex = 3;
            this.textBox1.Text = "";
            // 
            // button1
            // 
            this.button1.Location = new System.Drawing.Point(183, 0);
            this.button1.Name = "mPopupButton";
            this.button1.Size = new System.Drawing.Size(22, 23);
            this.button1.TabIndex = 2;
            this.button1.Text = "flatButton1";
            // 
            // PopupEditor
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.textBox1);
            this.Controls.Add(this.button1);
            this.Name = "PopupEditor";
            this.Size = new System.Drawing.Size(224, 27);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        #region Private classes

        /// <summary>
        /// Flat button drawn with theme colors and a centered ellipsis. ButtonDown is its only
        /// signal to the editor.
        /// </summary>
        protected class PopupButton : Control
        {
            enum ButtonMode
            {
                None,
                ButtonHighlight,
                ButtonDown
            };

            public event EventHandler ButtonDown;

            /// <summary>
            /// Used only to pick the fill color in OnPaint: hover, pressed or normal.
            /// </summary>
            private ButtonMode mButtonMode = ButtonMode.None;
            
            protected override void OnMouseEnter(EventArgs e)
            {
                mButtonMode = ButtonMode.ButtonHighlight;
                Refresh();
            }

            protected override void OnMouseLeave(EventArgs e)
            {
                mButtonMode = ButtonMode.None;
                Refresh();
            }

            protected override void OnMouseDown(MouseEventArgs e)
            {
                // Checked against the client area; a press outside it clears the pressed look and
                // raises nothing.
                if (this.ClientRectangle.Contains(e.X, e.Y))
                {
                    mButtonMode = ButtonMode.ButtonDown;
                    if (ButtonDown != null)
                        ButtonDown(this, new EventArgs());
                }
                else
                {
                    mButtonMode = ButtonMode.None;
                }
                Refresh();
                
                base.OnMouseDown(e);
            }

            protected override void OnMouseUp(MouseEventArgs e)
            {
                // After release the button shows the hover look if the pointer is still over it,
                // and the normal look otherwise.
                if (this.ClientRectangle.Contains(e.X, e.Y))
                {
                    mButtonMode = ButtonMode.ButtonHighlight;
                }
                else
                {
                    mButtonMode = ButtonMode.None;
                }
                Refresh();

                base.OnMouseUp(e);
            }

            /// <summary>
            /// Every GDI+ object created for drawing is added to the DisposableCollection scoped by
            /// the using block.
            /// </summary>
            protected override void OnPaint(PaintEventArgs e)
            {               
                using (DisposableCollection disposables = new DisposableCollection())
                {
                    Pen borderPen = new Pen(EditorThemeStyles.ButtonBorderColor);
                    disposables.Add(borderPen);

                    Brush fillBrush;
                    if (mButtonMode == ButtonMode.ButtonHighlight)
                        fillBrush = new SolidBrush(EditorThemeStyles.ButtonBackColorOver);
                    else if (mButtonMode == ButtonMode.ButtonDown)
                        fillBrush = new SolidBrush(EditorThemeStyles.ButtonBackColorDown);
                    else
                        fillBrush = new SolidBrush(EditorThemeStyles.ButtonBackColor);
                    disposables.Add(fillBrush);

                    e.Graphics.FillRectangle(fillBrush, this.ClientRectangle);
                    e.Graphics.DrawRectangle(
                        borderPen,
                        this.ClientRectangle.X,
                        this.ClientRectangle.Y,
                        this.ClientRectangle.Width - 1,
                        this.ClientRectangle.Height - 1);

                    // Centered both ways so the ellipsis sits in the middle of the button whatever
                    // its size.
                    StringFormat stringFormat = new StringFormat(StringFormat.GenericDefault);
                    disposables.Add(stringFormat);
                    stringFormat.Alignment = StringAlignment.Center;
                    stringFormat.LineAlignment = StringAlignment.Center;

                    Brush textBrush = new SolidBrush(EditorThemeStyles.ButtonTextColor);
                    disposables.Add(textBrush);

                    e.Graphics.DrawString(
                        "...",
                        this.Font,
                        textBrush,
                        this.ClientRectangle,
                        stringFormat);
                }
            }
        }
        #endregion
    }
}
