/*
 * Borderless, topmost popup that edits a TimeOfDay with an HH:mm:ss up-down picker; the editor
 * seeds it through SetValue and, after it closes, reads PopupResult and Value. Ok stores the
 * picker's time and Clear stores an empty TimeOfDay. Both mark the result Accepted and close the
 * form.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using DALLEDEX.T4Grid.UserEdit.Editors;
using DALLEDEX.T4Grid.Controls;
using DALLEDEX.T4Grid.UserEdit;

namespace DALLEDEX.T4Grid.Configuration.GridEditors
{
    public partial class TimeOfDayPopupForm : Form, IComboStyleEditor
    {
        private TimeOfDay mValue = new TimeOfDay();
        PopupResult mResult;

        public TimeOfDayPopupForm()
        {
			InitializeComponent();

            InitializeCombos();
            this.AcceptButton = button1;
            // Escape therefore runs the Clear handler, which also accepts and closes.
            this.CancelButton = button2;
            this.BackColor = T4Grid.EditorThemeStyles.FormBackColor;
            this.ForeColor = T4Grid.EditorThemeStyles.FormTextColor;
        }

        public PopupResult PopupResult
        {
            get { return mResult; }
        }

        public TimeOfDay Value
        {
            get { return mValue; }
        }

       public void SetValue(TimeOfDay val)
        {
            mValue = val;
            // The date part is fixed and never read back; only hour, minute and second reach the
            // picker.
            DateTime dt = new DateTime(2009,7,31, val.Hour, val.Minute, val.Second);
            StartTimePicker.Value = dt;
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            // One pixel less than the client size, so the outline stays inside the form.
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
            DateTime dt = StartTimePicker.Value;
            mValue = new TimeOfDay(dt.Hour, dt.Minute, dt.Second); 
            mResult = PopupResult.Accepted;
            Close();
        }

        private void button2_Click(object sender, EventArgs e)
        {
            // The default TimeOfDay is what Clear hands back; the picker is reset to midnight to
            // match.
            mValue = new TimeOfDay();
            StartTimePicker.Value = new DateTime(2009, 7, 31, 0, 0, 0);
            mResult = PopupResult.Accepted;
            Close();
        }
    }
}
