/*
 * Borderless, topmost popup that edits a TimeSpanValue as hours, minutes and seconds on an
 * HH:mm:ss up-down picker. SetValue loads the picker, Value builds a fresh TimeSpanValue from the
 * picker each time it is read, and Ok marks the result Accepted and closes.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using DALLEDEX.T4Grid.UserEdit.Editors;
using DALLEDEX.T4Grid.Controls;
using DALLEDEX.T4Grid.UserEdit;

namespace DALLEDEX.T4Grid.Configuration.GridEditors
{
   
    public partial class TimeSpanEditorPopupForm : Form, IComboStyleEditor
    {
        private TimeSpanValue mValue = new TimeSpanValue();
        PopupResult mResult;

        public TimeSpanEditorPopupForm()
        {
			InitializeComponent();

            InitializeCombos();
            this.AcceptButton = button1;
            this.CancelButton = button2;
            this.BackColor = T4Grid.EditorThemeStyles.FormBackColor;
            this.ForeColor = T4Grid.EditorThemeStyles.FormTextColor;
        }

        public PopupResult PopupResult
        {
            get { return mResult; }
        }

        public TimeSpanValue Value
        {
            get 
            {
                DateTime dt = StartTimePicker.Value;
                // Read from the picker, not from mValue, so it reflects any edits even before Ok.
                return new TimeSpanValue(dt.Hour, dt.Minute, dt.Second); 
            }
        }

        public void SetValue(TimeSpanValue val)
        {
            mValue = val;
            // Hours must be 0 to 23 here, or the DateTime constructor throws
            // ArgumentOutOfRangeException; the date is never read back.
            DateTime dt = new DateTime(2009,7,1, val.Hours, val.Minutes, val.Seconds);
            StartTimePicker.Value = dt;
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            e.Graphics.DrawRectangle(Pens.Black, new Rectangle(ClientRectangle.X, ClientRectangle.Y, ClientRectangle.Width - 1, ClientRectangle.Height - 1));        
        }

        private void InitializeCombos()
        {
        }

        public Rectangle DropDownRect
        {
            get { return Rectangle.Empty; }
        }

        private void button1_Click(object sender, EventArgs e)
        {
            // mResult stays at its default until Ok sets Accepted here.
            mResult = PopupResult.Accepted;
            Close();
        }

        private void button2_Click(object sender, EventArgs e)
        {
            // Resets the picker to midnight without closing; Escape, as the form's cancel button,
            // does the same.
            StartTimePicker.Value = new DateTime(2009,7,31,0,0,0);
        }

    }
}
