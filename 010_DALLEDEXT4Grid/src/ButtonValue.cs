/*
 * Describes a button used as a cell value: a label, an optional image, a click callback and a
 * stored object. Each constructor builds one ButtonVirtualEditor from these, and every public
 * property reads back from that editor rather than keeping its own copy. The editor is exposed
 * only inside the assembly.
 */
using System.Drawing;
using DALLEDEX.T4Grid.UserEdit.Editors;

namespace DALLEDEX.T4Grid {
    public class ButtonValue {
        public delegate void ButtonClickEventHandler(object buttonvalue);
        private ButtonVirtualEditor mButtonEditor;
        /// <summary>
        /// Label-only form: the image is passed as null.
        /// </summary>
        public ButtonValue(string label, ButtonClickEventHandler callback, object buttonvalue) {
            mButtonEditor = new ButtonVirtualEditor(null, label, callback, buttonvalue);
        }
        /// <summary>
        /// Image-only form: the label becomes an empty string, not null.
        /// </summary>
        public ButtonValue(Image image, ButtonClickEventHandler callback, object buttonvalue) {
            mButtonEditor = new ButtonVirtualEditor(image, string.Empty, callback, buttonvalue);
        }
        public ButtonValue(Image image, string label, ButtonClickEventHandler callback, object buttonvalue) {
            mButtonEditor = new ButtonVirtualEditor(image, label, callback, buttonvalue);
        }
        public string Label {
            get { return mButtonEditor.Text; }
        }
        public Image Image {
            get { return mButtonEditor.Image; }
        }
        public object ClickValue {
            get { return mButtonEditor.ClickValue; } 
        }
        internal ButtonVirtualEditor ButtonEditor {
            get { return mButtonEditor; }
        }
    }
}
