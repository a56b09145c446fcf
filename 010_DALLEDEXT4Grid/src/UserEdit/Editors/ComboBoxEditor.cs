using System;
using System.Drawing;
using System.Windows.Forms;

namespace DALLEDEX.T4Grid.UserEdit.Editors
{
    /// <summary>
    /// A combo box as a grid cell editor. The value is the selected item (or the typed text when
    /// the list allows editing). Choosing an item commits, Enter commits, Escape cancels.
    /// </summary>
    public class ComboBoxEditor : ComboBox, IGridEditor, IGridEditorEvents
    {
        public event EventHandler EditorValueChanged;
        public event EventHandler CommitEditor;
        public event EventHandler CancelEditor;

        /// <summary>
        /// Called before a value is set, so the items can be (re)loaded for the cell being edited.
        /// </summary>
        public Action InitializeComboItems;

        private bool mSettingValue;

        public Control Control
        {
            get { return this; }
        }

        /// <summary>
        /// Selects the item equal to val (comparing item values where ValueMember is set); an
        /// editable list shows val as text when no item matches.
        /// </summary>
        public virtual void SetEditorValue(object val)
        {
            InitializeComboItems?.Invoke();

            mSettingValue = true;
            try
            {
                for (int i = 0; i < Items.Count; i++)
                {
                    object item = Items[i];
                    object itemvalue = string.IsNullOrEmpty(ValueMember) ? item : FilterItemOnProperty(item, ValueMember);
                    if (Equals(itemvalue, val) || Equals(item, val))
                    {
                        SelectedIndex = i;
                        return;
                    }
                }
                SelectedIndex = -1;
                if (DropDownStyle != ComboBoxStyle.DropDownList)
                {
                    Text = val != null ? val.ToString() : string.Empty;
                }
            }
            finally
            {
                mSettingValue = false;
            }
        }

        /// <summary>
        /// The selected item's value, or the text of an editable list when nothing is selected.
        /// </summary>
        public virtual object GetEditorValue()
        {
            if (SelectedIndex >= 0)
            {
                object item = SelectedItem;
                return string.IsNullOrEmpty(ValueMember) ? item : FilterItemOnProperty(item, ValueMember);
            }
            if (DropDownStyle != ComboBoxStyle.DropDownList)
            {
                return Text;
            }
            return null;
        }

        /// <summary>
        /// Screen rectangle of the dropped-down list (empty when the list is closed).
        /// </summary>
        public Rectangle DropDownRect
        {
            get
            {
                if (!DroppedDown)
                {
                    return Rectangle.Empty;
                }
                Rectangle screen = RectangleToScreen(ClientRectangle);
                int count = Math.Max(1, Math.Min(Items.Count, MaxDropDownItems));
                return new Rectangle(screen.Left, screen.Bottom, Math.Max(DropDownWidth, screen.Width), count * ItemHeight + 2);
            }
        }

        protected override void OnSelectedIndexChanged(EventArgs e)
        {
            base.OnSelectedIndexChanged(e);
            if (!mSettingValue)
            {
                EditorValueChanged?.Invoke(this, EventArgs.Empty);
            }
        }

        protected override void OnSelectionChangeCommitted(EventArgs e)
        {
            base.OnSelectionChangeCommitted(e);
            if (!mSettingValue && !DroppedDown)
            {
                CommitEditor?.Invoke(this, EventArgs.Empty);
            }
        }

        protected override void OnDropDownClosed(EventArgs e)
        {
            base.OnDropDownClosed(e);
            if (!mSettingValue)
            {
                CommitEditor?.Invoke(this, EventArgs.Empty);
            }
        }

        protected override bool ProcessDialogKey(Keys keyData)
        {
            if (keyData == Keys.Enter && !DroppedDown)
            {
                CommitEditor?.Invoke(this, EventArgs.Empty);
                return true;
            }
            if (keyData == Keys.Escape && !DroppedDown)
            {
                CancelEditor?.Invoke(this, EventArgs.Empty);
                return true;
            }
            return base.ProcessDialogKey(keyData);
        }
    }
}
