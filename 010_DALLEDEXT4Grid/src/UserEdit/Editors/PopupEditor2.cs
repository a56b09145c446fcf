/*
 * Provides the same text-plus-button popup cell editor without subclassing. The popup form comes
 * from a Func<Form> passed to the constructor or set through CreateForm, and the display text from
 * an optional Func<object, string>. OpenPopup detaches the open triggers, builds the form through
 * CreatePopupForm, which seeds it and hooks ValueUpdated and FormClosing, then shows it below the
 * text area. While the popup is open, pf_ValueUpdated copies each new value into mEditorValue and
 * refreshes the text. On close, whichever close handler first finds mPopupForm set takes the
 * accepted value or restores the one from SetEditorValue, raises PopupClosed and CommitEditor, and
 * queues EnableButtons.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using DALLEDEX.T4Grid.Util;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.UserEdit.Editors;

namespace DALLEDEX.T4Grid.UserEdit.Editors
{
    /// <summary>
    /// Behaviour is configured through delegates instead of overrides. Every call to either
    /// delegate is wrapped, so its exceptions are traced rather than thrown.
    /// </summary>
    public class PopupEditor2 : UserControl, IGridEditor, IGridEditorEvents, IPopupEditor
    {
        /// <summary>
        /// Set only by SetEditorValue. It is restored into mEditorValue when a popup closes without
        /// an Accepted result.
        /// </summary>
        private object mOrigValue = null;
        /// <summary>
        /// Value handed out by GetEditorValue and shown in the text area. It follows every
        /// ValueUpdated from an open popup.
        /// </summary>
        private object mEditorValue = null;
        /// <summary>
        /// Called once per OpenPopup to build a fresh form. When it is null, opening traces an
        /// error and shows nothing.
        /// </summary>
        private Func<Form> mFormFunc = null;
        /// <summary>
        /// Optional formatter for the displayed text; when it is null, the value's ToString is
        /// used.
        /// </summary>
        private Func<object, string> mFormatFunc = null;
        /// <summary>
        /// Set by OpenPopup and cleared first by whichever close handler runs. A null field tells
        /// the other close handler that this close is already done.
        /// </summary>
        private Form mPopupForm = null;
        private System.ComponentModel.IContainer components = null;
        private CellTextDisplay textBox1;
        private PopupButton button1;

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
        /// Opens the popup attached to this control.
        /// </summary>
        public void OpenPopup()
        {
            // Detached before the form is built so a repeated press cannot open a second popup.
            // EnableButtons restores the triggers after close.
            DisableButtons();

            Form popupForm = CreatePopupForm();
            if (popupForm != null)
            {
                // The popup is anchored at the screen position of the text area's bottom-left
                // corner, just below the displayed value.
                Point p = PointToScreen(new Point(textBox1.Left, textBox1.Bottom));

                // Raised before the form is shown, so subscribers can adjust the popup form first.
                if (ShowPopup != null)
                    ShowPopup(this, new PopupEventArgs(popupForm));

                // Stored before showing so ClosePopup and both close handlers can recognise the
                // open popup.
                mPopupForm = popupForm;
                PopupHelper.ShowPopup(FindForm(), popupForm, p, new EventHandler<PopupHelper.PopupClosedEventArgs>(mPopupHelper_PopupClosed));
            }
        }

        /// <summary>
        /// Closes the popup, if it is currently open.
        /// </summary>
        public void ClosePopup()
        {
            if (mPopupForm != null)
            {
                PopupHelper.ClosePopup(mPopupForm);
            }
        }

        /// <summary>
        /// Mirrors whether button1_ButtonDown is attached, so the enable and disable paths never
        /// subscribe twice. It starts true because the constructors attach it.
        /// </summary>
        private bool mButtonsEnabled = true;

        /// <summary>
        /// Constructor.
        /// </summary>
        public PopupEditor2()
        {
            // Leaves both delegates null, so CreateForm must be assigned before a popup can open.
            InitializeComponent();
            button1.ButtonDown += new EventHandler(button1_ButtonDown);
            textBox1.CustomDisplayText += new EventHandler<CellTextDisplay.CustomDisplayTextEventArgs>(textBox1_CustomDisplayText);
        }

        /// <summary>
        /// Either delegate may be null here and can be set later through CreateForm and
        /// FormatDisplayText.
        /// </summary>
        public PopupEditor2(Func<Form> formfunc, Func<object, string> formatfunc)
        {
            InitializeComponent();
            mFormFunc = formfunc;
            mFormatFunc = formatfunc;
            button1.ButtonDown += new EventHandler(button1_ButtonDown);
            textBox1.CustomDisplayText += new EventHandler<CellTextDisplay.CustomDisplayTextEventArgs>(textBox1_CustomDisplayText);
        }

        /// <summary>
        /// This is the method that will be called to create the form each time the popup is opened.
        /// </summary>
        public Func<Form> CreateForm
        {
            get { return mFormFunc; }
            set { mFormFunc = value; }
        }

        /// <summary>
        /// This method is called to create the text that will be displayed for the editor value.
        /// </summary>
        public Func<object, string> FormatDisplayText
        {
            get { return mFormatFunc; }
            set { mFormatFunc = value; }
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
            // The button is at most 30 pixels wide and fills the full client height. Example: a
            // 120 by 20 client area gives buttonSize 20 and a button at x 100. The text area is
            // then 98 wide and 18 high at (1,1).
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
            // KeyData carries modifier keys too, so Ctrl+Enter or Shift+Escape raise nothing; only
            // the bare keys commit or cancel.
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

            // Base handling still runs, so KeyDown subscribers also receive the key.
            base.OnKeyDown(e);
        }

        protected override void OnPaintBackground(PaintEventArgs pevent)
        {
            // Fills with the system window color whether or not the control is enabled, without
            // the base background painting.
            pevent.Graphics.Clear(System.Drawing.SystemColors.Window);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            // Pens.Black is a shared stock pen, so nothing is disposed here. Subtracting one keeps
            // the right and bottom border lines inside the client area.
            e.Graphics.DrawRectangle(
                Pens.Black,
                this.ClientRectangle.X,
                this.ClientRectangle.Y,
                this.ClientRectangle.Width - 1,
                this.ClientRectangle.Height - 1);
        }

        /// <summary>
        /// Opens on press, not release, through the same OpenPopup path as the text area click.
        /// </summary>
        private void button1_ButtonDown(object sender, EventArgs e)
        {
            OpenPopup();
        }

        /// <summary>
        /// Chooses the text to draw: empty for null, the format delegate's result when one is set,
        /// and ToString otherwise. If the delegate throws, the error is traced and e.Text keeps the
        /// text it arrived with.
        /// </summary>
        private void textBox1_CustomDisplayText(object sender, CellTextDisplay.CustomDisplayTextEventArgs e)
        {
            if (mEditorValue != null)
            {
                if (mFormatFunc != null)
                {
                    try
                    {
                        e.Text = mFormatFunc(mEditorValue);
                    }
                    catch (Exception ex)
                    {
                        Tracing.ErrorTrace("PopupEditor2.textBox1_CustomDisplayText(), Custom text formatting function raised an unhandled exception: {0}", ex);
                    }
                }
                else
                {
                    e.Text = mEditorValue.ToString();
                }
            }
            else
            {
                e.Text = "";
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

        /// <summary>
        /// Clears mPopupForm before anything else, so f_FormClosing, which checks the same field,
        /// returns early if it fires later for this form. It then unhooks both form handlers before
        /// settling the value and raising PopupClosed and CommitEditor.
        /// </summary>
        private void mPopupHelper_PopupClosed(object sender, PopupHelper.PopupClosedEventArgs e)
        {
            if (mPopupForm == null)
                return;
            mPopupForm = null;

            Form popup = e.Popup;
            if (popup != null)
            {
                popup.FormClosing -= new FormClosingEventHandler(f_FormClosing);

                // A form that does not implement IPopupEditorForm leaves mEditorValue unchanged,
                // so the close still commits the current value.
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
                this.BeginInvoke(new MethodInvoker(EnableButtons));
        }

        /// <summary>
        /// Works the same way as mPopupHelper_PopupClosed: whichever handler sees mPopupForm set
        /// does the work and clears it, so each close is processed once. Here the form comes from
        /// the sender instead of the event args.
        /// </summary>
        private void f_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (mPopupForm == null)
                return;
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
                this.BeginInvoke(new MethodInvoker(EnableButtons));
        }

        /// <summary>
        /// Sets the value for the editor.
        /// </summary>
        /// <param name="val">Value.</param>
        public void SetEditorValue(object val)
        {
            // mOrigValue changes only here, so it stays the revert point for every popup opened
            // until the next call.
            mOrigValue = val;
            mEditorValue = val;

            // Uses ToString rather than FormatDisplayText; custom formatting is applied through
            // the CustomDisplayText handler.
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
            // Returns the live value, including updates pushed by an open popup.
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
        /// Used after popup updates. Unlike textBox1_CustomDisplayText, a throwing format delegate
        /// here leaves str at its initial empty value, so the text area is cleared instead of
        /// keeping its old text.
        /// </summary>
        private void UpdateDisplayText()
        {
            // Update display text
            if (mEditorValue != null)
            {
                if (mFormatFunc != null)
                {
                    string str = "";
                    try
                    {
                        str = mFormatFunc(mEditorValue);
                    }
                    catch (Exception ex)
                    {
                        Tracing.ErrorTrace("PopupEditor2.UpdateDisplayText(), Custom text formatting function raised an unhandled exception: {0}", ex);
                    }
                    textBox1.Text = str;
                }
                else
                {
                    textBox1.Text = mEditorValue.ToString();
                }
            }
            else
                textBox1.Text = "";
        }

        /// <summary>
        /// Returns null, with a trace, when no creation delegate is set or when it throws.
        /// Otherwise FormClosing is hooked, and an IPopupEditorForm is seeded with mEditorValue
        /// before ValueUpdated is subscribed, so anything raised during SetValue is not seen here.
        /// </summary>
        private Form CreatePopupForm()
        {
            if (mFormFunc == null)
            {
                Tracing.ErrorTrace("PopupEditor2.CreatePopupForm(), No form creation method defined.");
                return null;
            }

            Form popupForm = null;
            try
            {
                // Exceptions from the delegate are traced below and leave popupForm null, so
                // OpenPopup shows nothing.
                popupForm = mFormFunc();
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("PopupEditor2.CreatePopupForm(), Form creation function raised an unhandled exception: {0}", ex);
            }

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
        /// Copies the form's current value and redraws at once with Refresh. No event is raised
        /// here, so listeners see the new value when CommitEditor fires on close.
        /// </summary>
        private void pf_ValueUpdated(object sender, EventArgs e)
        {
            IPopupEditorForm pf = sender as IPopupEditorForm;
            if (pf != null)
            {
                mEditorValue = pf.GetValue();
                UpdateDisplayText();
                this.Refresh();
            }

        }

        /// <summary>
        /// Runs from the BeginInvoke queued on close, after the message that closed the popup has
        /// been handled. It re-attaches both open triggers.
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
            // Removes the delegate the text area holds to this editor before the controls are
            // disposed.
            textBox1.CustomDisplayText -= new EventHandler<CellTextDisplay.CustomDisplayTextEventArgs>(textBox1_CustomDisplayText);
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// The layout set here is replaced by OnSizeChanged once the size below is applied.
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
            // PopupEditor2
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.textBox1);
            this.Controls.Add(this.button1);
            this.Name = "PopupEditor2";
            this.Size = new System.Drawing.Size(224, 27);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        #region Private classes

        /// <summary>
        /// Has the same hover, press and release states as the themed button, but draws with stock
        /// system brushes.
        /// </summary>
        private class PopupButton : Control
        {
            enum ButtonMode
            {
                None,
                ButtonHighlight,
                ButtonDown
            };

            public event EventHandler ButtonDown;

            /// <summary>
            /// Selects the fill brush in OnPaint: ControlLightLight on hover, ControlDark while
            /// pressed, Control otherwise.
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
                // Only a press inside the client area shows the pressed state and raises
                // ButtonDown.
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
                // On release the button returns to hover if the pointer is still over it, and to
                // normal otherwise.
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
            /// Stock pens and system brushes are shared objects and are not disposed. Only the
            /// StringFormat created below is disposed, at the end.
            /// </summary>
            protected override void OnPaint(PaintEventArgs e)
            {
                Pen borderPen = Pens.Black;
                Brush fillBrush = SystemBrushes.Control;
                if (mButtonMode == ButtonMode.ButtonHighlight)
                    fillBrush = SystemBrushes.ControlLightLight;
                else if (mButtonMode == ButtonMode.ButtonDown)
                    fillBrush = SystemBrushes.ControlDark;

                e.Graphics.FillRectangle(fillBrush, this.ClientRectangle);
                e.Graphics.DrawRectangle(
                    borderPen,
                    this.ClientRectangle.X,
                    this.ClientRectangle.Y,
                    this.ClientRectangle.Width - 1,
                    this.ClientRectangle.Height - 1);
                
                // Centered both ways so the ellipsis stays in the middle at any button size.
                StringFormat stringFormat = new StringFormat(StringFormat.GenericDefault);
                stringFormat.Alignment = StringAlignment.Center;
                stringFormat.LineAlignment = StringAlignment.Center;

                e.Graphics.DrawString(
                    "...",
                    this.Font,
                    Brushes.Black,
                    this.ClientRectangle,
                    stringFormat);

                stringFormat.Dispose();
            }
        }

        private class PopupTextBox : TextBox
        {
            public event EventHandler CancelEditor;

            public event EventHandler CommitEditor;

            public string Value
            {
                get { return this.Text; }
                set { this.Text = value; }
            }

            protected override void OnKeyDown(KeyEventArgs e)
            {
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

                base.OnKeyDown(e);
            }

        }

        #endregion
    }
}
