/*
 * Grid cell editor for a TimeOfDay value: a text display of the value next to a "..." button that
 * opens a TimeOfDayPopupForm below the cell through PopupHelper. The host loads the value with
 * SetEditorValue. The button, or a click on the text once a popup has closed, calls OpenPopup,
 * which detaches both triggers, seeds the popup with mEditorValue and shows it. When it closes,
 * mPopupHelper_PopupClosed keeps an accepted value, raises PopupClosed and then CommitEditor, and
 * queues EnableButtons. Enter and Escape raise CommitEditor and CancelEditor.
 */
#nullable disable warnings
using System;
using System.Drawing;
using System.Windows.Forms;
using DALLEDEX.T4Grid.Controls;
using DALLEDEX.T4Grid.UserEdit;
using DALLEDEX.T4Grid.UserEdit.Editors;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Grid.Configuration.GridEditors
{
    public partial class TimeOfDayEditor : UserControl, IGridEditor, IGridEditorEvents, IPopupEditor
    {
        public event EventHandler EditorValueChanged;
        public event EventHandler CommitEditor;
        public event EventHandler CancelEditor;
        public event UserEdit.PopupEventHandler ShowPopup;
        public event EventHandler PopupClosed;

        private TimeOfDay mOrigValue;
        private TimeOfDay mEditorValue;
        /// <summary>
        /// The open popup, or null; ClosePopup only acts while it is set.
        /// </summary>
        private Form mPopupForm;
        /// <summary>
        /// Records whether the open-popup handlers are attached, so they are never added or removed
        /// twice.
        /// </summary>
        private bool mButtonsEnabled = true;

        public TimeOfDayEditor()
        {
            InitializeComponent();
            this.textBox1.BackColor = T4Grid.EditorThemeStyles.EditorBackColor;
            this.textBox1.ForeColor = T4Grid.EditorThemeStyles.EditorTextColor;
            mPopupButton.Text = "...";
            // The text click handler is not wired here; EnableButtons first attaches it once a
            // popup has closed.
            mPopupButton.ButtonDown += new EventHandler(mPopupButton_ButtonDown);
        }



        void mPopupButton_ButtonDown(object sender, EventArgs e)
        {
            OpenPopup();
        }

        protected override void OnSizeChanged(EventArgs e)
        {
            base.OnSizeChanged(e);

            // For the designer's 224×27 client area the button is 27 wide at x=197, and the text
            // display is 224-27-2=195 wide and 25 high at (1,1), inside the border.
            int buttonWidth = Math.Min(30, Height);

            mPopupButton.Width = buttonWidth;
            mPopupButton.Height = ClientRectangle.Height;
            mPopupButton.Location = new Point(ClientRectangle.Right - buttonWidth, ClientRectangle.Top);

            textBox1.Width = ClientRectangle.Width - buttonWidth - 2;
            textBox1.Location = new Point(1, 1);
            textBox1.Height = ClientRectangle.Height - 2;

        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
           // KeyData must equal the bare key, so Enter or Escape with a modifier raises nothing.
           if (e.KeyData == Keys.Enter)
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

        protected override void OnPaintBackground(PaintEventArgs pevent)
        {
            // Uses the window system color, not the theme colors applied to the text display.
            pevent.Graphics.Clear(SystemColors.Window);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            // Width and height are one less because the outline covers width+1 pixels, which keeps
            // it inside the control.
            e.Graphics.DrawRectangle(Pens.Black, ClientRectangle.X, ClientRectangle.Y, ClientRectangle.Width - 1, ClientRectangle.Height - 1);        
        }

        private void EnableButtons()
        {
            if (!mButtonsEnabled)
            {
                // A new delegate for the same method and instance equals the attached one, which
                // is what lets DisableButtons remove it.
                mPopupButton.ButtonDown += new System.EventHandler(mPopupButton_ButtonDown);
                this.textBox1.Click += new System.EventHandler(textBox1_Click);
                mButtonsEnabled = true; 
            }
        }

        private void DisableButtons()
        {
            if (mButtonsEnabled)
            {
                mPopupButton.ButtonDown -= new System.EventHandler(mPopupButton_ButtonDown);
                this.textBox1.Click -= new System.EventHandler(textBox1_Click);
                mButtonsEnabled = false;
            }
        }

        private void textBox1_Click(object sender, EventArgs e)
        {
            OpenPopup();
        }

        protected Form CreatePopupForm()
        {
            TimeOfDayPopupForm f = new TimeOfDayPopupForm();
            f.FormClosing += new FormClosingEventHandler(f_FormClosing);
            f.SetValue(mEditorValue);
            return f;
        }

        private void mPopupHelper_PopupClosed(object sender, PopupHelper.PopupClosedEventArgs e)
        {
            // Cleared first so that a ClosePopup from a handler of the events below does nothing.
            mPopupForm = null;

            if (e.Popup is TimeOfDayPopupForm popup)
            {
                popup.FormClosing -= new FormClosingEventHandler(f_FormClosing);
                // Otherwise mEditorValue is kept, though PopupClosed and CommitEditor still
                // follow.
                if (popup.PopupResult == PopupResult.Accepted)
                {
                    mEditorValue = popup.Value;
                }
            }
            
            if (this.PopupClosed != null)
                PopupClosed(this, new EventArgs());

            if (CommitEditor != null)
                CommitEditor(this, new EventArgs());

            // Queued so the handlers return only after this close completes; f_FormClosing queues
            // it as well, and the flag makes the second call a no-op.
            BeginInvoke(new MethodInvoker(EnableButtons));
        }

        private void f_FormClosing(object sender, FormClosingEventArgs e)
        {
            BeginInvoke(new MethodInvoker(EnableButtons));
        }

// IGridEditor -----------------------------------------------------------------

        public void SetEditorValue(object val)
        {
            // Null or another type is ignored, and the old value and text stay.
            if (val is TimeOfDay to)         
            {
                mOrigValue = to;
                mEditorValue = to;

                textBox1.Text = mEditorValue.ToString();
            }
        }

        public object GetEditorValue()
        {
            return mEditorValue; 
        }

        public Control Control
        {
            get { return this; }
        }

// IPopupEditor  -----------------------------------------------------------------

        public void OpenPopup()
        {
            DisableButtons(); // Ensure the user doesn't see/do the same thing twice.

            // Create popup and set start location below control.
            Form form = CreatePopupForm();
            // Popup origin in screen coordinates, two pixels below the text display's bottom left.
            Point p = this.PointToScreen(new Point(textBox1.Left, textBox1.Bottom + 2));

            if (ShowPopup != null)
                ShowPopup(this, new UserEdit.PopupEventArgs(form));

            mPopupForm = form;
            
            // Request that the expand form be made a popup
            PopupHelper.ShowPopup(this.FindForm(), form, p, mPopupHelper_PopupClosed);
        }

        public void ClosePopup()
        {
            if (mPopupForm != null)
                PopupHelper.ClosePopup(mPopupForm);
        }
    }
}
