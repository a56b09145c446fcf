using System;
using System.Windows.Forms;
using DALLEDEX.T4Grid.Configuration.GridEditors;

namespace DALLEDEX.T4Grid.Configuration
{
    /// <summary>
    /// This class represents a Button that can be displayed within a cell of the Grid control
    /// and will allow setup to invoke some action.
    /// </summary>
    public class ButtonValue
    {
        private readonly string mLabel = null;
        private ButtonVirtualEditor mButtonEditor = null;

        /// <summary>
        /// Constructor
        /// </summary>
        public ButtonValue(string lbl, Action action)
        {
            mLabel = lbl;
            // One editor is created per value and reused for every use of this button value.
            mButtonEditor = new ButtonVirtualEditor(lbl, action);
        }

        /// <summary>
        /// Gets the button label.
        /// </summary>
        public string Label
        {
            get { return mLabel; }
        }

        internal ButtonVirtualEditor ButtonEditor
        {
            get { return mButtonEditor; }
        }
    }
}
