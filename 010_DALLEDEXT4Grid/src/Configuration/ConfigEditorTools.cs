/*
 * Builds a one-row search bar from a docked icon, label and text box. It passes each change of the
 * box's text on as SearchTextChanged, carrying the current text. The public properties read and
 * write the child controls directly, so the control keeps no state of its own.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace DALLEDEX.T4Grid.Configuration
{
    /// <summary>
    /// Tool strip of the configuration editors: a filter icon, a "Search" label and a search box.
    /// SearchTextChanged is raised on every change of the search text.
    /// </summary>
    public class ConfigEditorTools : UserControl
    {
        /// <summary>
        /// The search text after a change.
        /// </summary>
        public class SearchEventArgs : EventArgs
        {
            public SearchEventArgs(string searchText)
            {
                SearchText = searchText;
            }

            public string SearchText { get; }
        }

        private readonly PictureBox mFilterPicture;
        private readonly Label mLabel;
        private readonly TextBox mSearchBox;

        public event EventHandler<SearchEventArgs> SearchTextChanged;

        public ConfigEditorTools()
        {
            mFilterPicture = new PictureBox
            {
                Dock = DockStyle.Left,
                Width = 22,
                SizeMode = PictureBoxSizeMode.CenterImage,
            };
            mLabel = new Label
            {
                Dock = DockStyle.Left,
                AutoSize = false,
                Width = 48,
                Text = "Search",
                TextAlign = ContentAlignment.MiddleLeft,
            };
            mSearchBox = new TextBox
            {
                Dock = DockStyle.Fill,
                BorderStyle = BorderStyle.FixedSingle,
            };
            // TextBox raises TextChanged also when SearchText is set in code, so programmatic
            // changes reach subscribers as well.
            mSearchBox.TextChanged += (s, e) => SearchTextChanged?.Invoke(this, new SearchEventArgs(mSearchBox.Text));

            // WinForms docks children from the last added to the first. The icon therefore docks
            // leftmost, the label next to it, and the Fill box, added first, takes the remaining
            // width.
            Controls.Add(mSearchBox);
            Controls.Add(mLabel);
            Controls.Add(mFilterPicture);
            Padding = new Padding(2);
            Size = new Size(300, 25);
        }

        /// <summary>
        /// The icon shown left of the search box.
        /// </summary>
        [DefaultValue(null)]
        public Image FilterImage
        {
            get { return mFilterPicture.Image; }
            set { mFilterPicture.Image = value; }
        }

        /// <summary>
        /// Hidden from the property grid and never written by the designer, so the search text is
        /// not stored in a form's generated code.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string SearchText
        {
            get { return mSearchBox.Text; }
            set { mSearchBox.Text = value; }
        }

        /// <summary>
        /// The colours are held by the child controls, and each getter returns the child's current
        /// value.
        /// </summary>
        public Color LabelForeColor
        {
            get { return mLabel.ForeColor; }
            set { mLabel.ForeColor = value; }
        }

        public Color EditorBackColor
        {
            get { return mSearchBox.BackColor; }
            set { mSearchBox.BackColor = value; }
        }

        public Color EditorForeColor
        {
            get { return mSearchBox.ForeColor; }
            set { mSearchBox.ForeColor = value; }
        }
    }
}
