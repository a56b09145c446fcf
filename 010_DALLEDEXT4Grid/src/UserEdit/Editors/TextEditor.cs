using static DALLEDEX.T4Grid.T4Grid;
using System;
using System.Windows.Forms;
using System.Drawing;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Grid.UserEdit.Editors
{
    /// <summary>
    /// Text box editor for grid cells.
    /// </summary>
    public class TextEditor : TextBox, IGridEditor, IGridEditorEvents
    {
        public TextEditor()
        {
            // AutoSize is off so the grid can size the editor to the cell height.
            this.AutoSize = false;
            this.BorderStyle = BorderStyle.FixedSingle;
        }

        /// <summary>
        /// When true, typing does not raise EditorValueChanged, so the grid only sees the value on
        /// commit.
        /// </summary>
        private bool mCommitOnly = false;
        public bool CommitOnly
        {
            get
            {
                return mCommitOnly;
            }
            set
            {
                mCommitOnly = value;
            }
        }

        protected override void OnGotFocus(EventArgs e)
        {
            // The whole text is selected on focus so typing replaces the cell value.
            this.SelectAll();
            
            base.OnGotFocus(e);
        }

        /// <summary>
        /// The colours always come from the theme. Values assigned to BackColor and ForeColor are
        /// ignored.
        /// </summary>
        public override Color BackColor
        {
            get
            {
                return EditorThemeStyles.EditorBackColor;
            }
            set
            {
                /* do nothing */
            }
        }

        public override Color ForeColor
        {
            get
            {
                return EditorThemeStyles.EditorTextColor;
            }
            set
            {
                /* do nothing */
            }
        }

        #region IGridEditor Members

        /// <summary>
        /// Sets the value for the editor.
        /// </summary>
        /// <param name="val">Value.</param>
        public void SetEditorValue(object val)
        {
            // A null value shows as empty text. GetEditorValue then returns "", not null.
            if (val == null)
                val = "";

            this.Text = val.ToString();
        }

        /// <summary>
        /// Gets the value from the editor.
        /// </summary>
        /// <returns>Value.</returns>
        public object GetEditorValue()
        {
            // The value is always a string, whatever type was passed to SetEditorValue.
            return this.Text;
        }

        /// <summary>
        /// Gets Control for the editor.
        /// </summary>
        public Control Control
        {
            get { return this; }
        }

        #endregion

        #region IGridEditorEvents Members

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

        protected override void OnKeyDown(KeyEventArgs e)
        {
            if (e.KeyData == Keys.Return)
            {
                if (CommitEditor != null)
                    CommitEditor(this, new EventArgs());
                // Enter and Escape are marked handled so the grid gets only the commit or cancel
                // events for them.
                e.Handled = true;
            }
            else if (e.KeyData == Keys.Escape)
            {
                if (CancelEditor != null)
                    CancelEditor(this, new EventArgs());
                e.Handled = true;
            }

            base.OnKeyDown(e);
        }

        /// <summary>
        /// base.OnTextChanged is not called, so TextChanged handlers on this control are not
        /// raised.
        /// </summary>
        protected override void OnTextChanged(EventArgs e)
        {
            if (EditorValueChanged != null)
                if (!mCommitOnly) // Only fire editor changed event if we are not in commit only mode.
                    EditorValueChanged(this, new EventArgs());
        }

        #endregion
    }
}
