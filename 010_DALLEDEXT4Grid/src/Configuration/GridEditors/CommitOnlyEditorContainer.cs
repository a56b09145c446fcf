/*
 * Hosts another grid editor next to an optional Ok button and presents the pair to the grid as a
 * single editor. SetEditorValue passes its value straight to the hosted editor. GetEditorValue,
 * however, returns only the value captured at the last commit, so edits in progress stay invisible
 * until the Ok button, the Enter key or the hosted editor's own commit event copies the hosted
 * value into mCommittedValue and raises CommitEditor. Combo, numeric and extra-configuration
 * requests go to the hosted editor when it implements the matching interface; otherwise they
 * return empty or neutral values and setters do nothing. OnSizeChanged lays out the button on the
 * right and stretches the hosted editor up to it.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.Drawing.Design;
using System.Drawing.Imaging;
using System.Windows.Forms;
using System.Windows.Forms.Design;
using DALLEDEX.T4Grid.UserEdit;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Grid.Configuration.GridEditors
{
    /// <summary>
    /// Editor to host and commit a child editor instance with an ok button.
    /// This class implements IGridEditor and is suitable for use in a grid cell.
    /// </summary>
    public class CommitOnlyEditorContainer : UserControl, IGridEditor, IGridEditorEvents, IExConfigurable, IComboStyleEditor, INumericEditor, IInitializable
    {
        /// <summary>
        /// The owned child editor; the constructor dereferences it at once, so it must not be null.
        /// </summary>
        private IGridEditor mHostedEditor;
        private DALLEDEX.T4Grid.Controls.FlatButton EditorOkButton;
        private System.ComponentModel.Container components;

        public event EventHandler EditorValueChanged;
        public event EventHandler CancelEditor;
        public event EventHandler CommitEditor;

        /// <summary>
        /// mCommittedValue is what GetEditorValue reports. It starts as boxed zero and changes only
        /// on SetEditorValue or a commit.
        /// </summary>
        private object mOriginalValue = 0;
        private object mCommittedValue = 0;
        private string mExConfig = string.Empty;
        private bool mShowOkButton = true;

        /// <summary>
        /// Wraps an IGridEditor with and ok button
        /// </summary>
        /// <param name="editor">The editor being hosted</param>
        /// <param name="showOkButton">Determines if an Ok button is visible (defaults to true)</param>
        public CommitOnlyEditorContainer(IGridEditor editor, bool showOkButton = true)
        {
            InitializeComponent();

            mHostedEditor = editor;
            // The hosted control gets tab index 1 and the Ok button is removed from the tab order
            // below, so keyboard focus goes to the hosted editor rather than the button.
            mHostedEditor.Control.TabIndex = 1;
            mHostedEditor.Control.TabStop = true;
            SuspendLayout();
            Controls.Add(mHostedEditor.Control);
            ResumeLayout(false);

            // Commit and cancel events raised by the hosted editor are relayed with this container
            // as sender, so the grid only needs to listen to the container.
            if (mHostedEditor is IGridEditorEvents)
            {
                IGridEditorEvents ev = mHostedEditor as IGridEditorEvents;
                ev.CommitEditor += (s, e) =>
                {
                    // Refreshes mCommittedValue like the OK button and Enter paths, then forwards
                    // the commit to any subscribers.
                    mCommittedValue = mHostedEditor.GetEditorValue();
                    if (CommitEditor != null)
                    {
                        CommitEditor(this, new EventArgs());
                    }
                };
                ev.CancelEditor += (s, e) =>
                {
                    CancelEditor(this, new EventArgs());
                };
            }

            // set up the ok button
            mShowOkButton = showOkButton;

            // Initial visibility is set directly here; later changes go through ShowOkButton,
            // which reruns the layout.
            EditorOkButton.Visible = mShowOkButton;
            EditorOkButton.TabStop = false;
            EditorOkButton.Click += OkButton_Click;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.EditorOkButton = new DALLEDEX.T4Grid.Controls.FlatButton();
            this.SuspendLayout();
            // 
            // OkButton
            // 
            this.EditorOkButton.Location = new System.Drawing.Point(283, 3);
            this.EditorOkButton.Name = "OkButton";
            this.EditorOkButton.Size = new System.Drawing.Size(24, 22);
            this.EditorOkButton.TabIndex = 3;
            this.EditorOkButton.Text = "Ok";
            this.Controls.Add(this.EditorOkButton);
            // 
            // CommitOnlyEditorContainer
            // 
            this.Name = "CommitOnlyEditorContainer";
            this.Size = new System.Drawing.Size(312, 36);
            this.ResumeLayout(false);

        }


        /// <summary>
        /// Gets or sets whether the Ok button is visible
        /// </summary>
        public bool ShowOkButton
        {
            get
            {
                return mShowOkButton;
            }
            set
            {
                mShowOkButton = value;
                // Calling OnSizeChanged reruns the layout so that the button shows or hides and
                // the editor width is recalculated at once.
                this.OnSizeChanged(EventArgs.Empty);
            }
        }

        protected override void OnSizeChanged(EventArgs e)
        {
            base.OnSizeChanged(e);

            // The button width follows the height, capped at 30. Example: a container 36 pixels
            // high gives buttonheight 30 and a 32-pixel button placed 33 pixels in from the right
            // edge; at a height of 22 the button is 24 wide and sits 25 pixels in.
            int buttonheight = Math.Min(30, Height);            

            // calculate button areas
            int rightside = ClientRectangle.Right;

            if (mShowOkButton)
            {
                EditorOkButton.Visible = true;
                EditorOkButton.Width = buttonheight + 2;
                EditorOkButton.Height = ClientRectangle.Height;
                EditorOkButton.Location = new Point(this.ClientRectangle.Right - buttonheight - 3, ClientRectangle.Top);
                // The editor's right limit becomes the button's left edge; without the button it
                // is the full client width.
                rightside = EditorOkButton.Bounds.Left;
            }
            else
            {
                EditorOkButton.Visible = false;
            }
            
            // lay out the editor
            if (mHostedEditor != null)
            {
                mHostedEditor.Control.Location = new Point(this.ClientRectangle.X, ClientRectangle.Top);
                // The width is rightside plus one, so the editor reaches one pixel past that
                // limit: onto the button's first column, or past the client edge when the button
                // is hidden.
                mHostedEditor.Control.Width = rightside + 1;
                mHostedEditor.Control.Height = this.ClientRectangle.Height;
            }
        }


        protected override void OnKeyDown(KeyEventArgs e)
        {
            // enter commits
            if (e.KeyData == Keys.Enter)
            {
                // The hosted value is captured only when CommitEditor has a subscriber; with none,
                // Enter leaves the committed value unchanged.
                if (this.CommitEditor != null)
                {
                    mCommittedValue = mHostedEditor.GetEditorValue();
                    this.CommitEditor(this, new EventArgs());
                }
            }
            // escape cancels
            else if (e.KeyData == Keys.Escape)
            {
                if (this.CancelEditor != null)
                {
                    this.CancelEditor(this, new EventArgs());
                }
            }


            // The base handler still runs after Enter or Escape, so KeyDown subscribers also see
            // these keys.
            base.OnKeyDown(e);
        }

        protected override void OnPaintBackground(PaintEventArgs pevent)
        {
            // The background is cleared to the window colour before OnPaint draws the border over
            // it.
            pevent.Graphics.Clear(SystemColors.Window);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            // The minus one keeps the right and bottom lines of the one-pixel border inside the
            // client area.
            e.Graphics.DrawRectangle(Pens.Black, this.ClientRectangle.X, this.ClientRectangle.Y, this.ClientRectangle.Width - 1, this.ClientRectangle.Height - 1);
        }

        #region IGridEditor Members
        
        public Control Control
        {
            get
            {
                return this;
            }
        }

        /// <summary>
        /// Sets the original, committed and hosted values together, so GetEditorValue returns val
        /// until the next commit.
        /// </summary>
        public void SetEditorValue(object val)
        {
            mOriginalValue = val;
            mCommittedValue = val;
            mHostedEditor.SetEditorValue(val);
        }

        /// <summary>
        /// Returns the last committed value, not the hosted editor's live value.
        /// </summary>
        public object GetEditorValue()
        {
            return mCommittedValue;
        }

        public IGridEditor GetEditor()
        {
            return mHostedEditor;
        }

        #endregion

        private void OkButton_Click(object sender, EventArgs e)
        {
            // As with Enter, the hosted value is copied only when someone listens to CommitEditor.
            if (this.CommitEditor != null)
            {
                mCommittedValue = mHostedEditor.GetEditorValue();
                this.CommitEditor(this, new EventArgs());
            }
        }
        
        public void SetExConfig(string exconfig)
        {
            // Extra configuration goes only to the hosted editor; the container applies none of it
            // itself.
            IExConfigurable container = mHostedEditor as IExConfigurable;
            if (container != null)
            {
                container.SetExConfig(exconfig);
            }
        }



        public System.Drawing.Rectangle DropDownRect
        {
            get
            {
                // ComboBoxEditor is tested first so that its rectangle is reported only while its
                // list is dropped down; other IComboStyleEditor hosts report theirs
                // unconditionally.
                if (mHostedEditor is DALLEDEX.T4Grid.UserEdit.Editors.ComboBoxEditor)
                {
                    DALLEDEX.T4Grid.UserEdit.Editors.ComboBoxEditor cb = mHostedEditor as DALLEDEX.T4Grid.UserEdit.Editors.ComboBoxEditor;
                    if (cb.DroppedDown)
                    {
                        return cb.DropDownRect;
                    }
                    else
                    {
                        return Rectangle.Empty;
                    }
                }
                else if(mHostedEditor is IComboStyleEditor)
                {
                    return (mHostedEditor as IComboStyleEditor).DropDownRect;
                }
                return Rectangle.Empty;
            }
        }




        public Types.Range<decimal> ValueRange
        {
            get
            {
                INumericEditor editor = mHostedEditor as INumericEditor;
                if (editor != null)
                {
                    return editor.ValueRange;
                }
                return Types.Range<decimal>.Empty;
            }
            set
            {
                INumericEditor editor = mHostedEditor as INumericEditor;
                if (editor != null)
                {
                     editor.ValueRange = value;
                }
            }
        }

        public decimal Increment
        {
            get
            {
                INumericEditor editor = mHostedEditor as INumericEditor;
                if (editor != null)
                {
                    return editor.Increment;
                }
                // Without a numeric host, the fallbacks are an increment of 1, zero decimals and
                // an empty range, and the setters are ignored.
                return 1;
            }
            set
            {
                INumericEditor editor = mHostedEditor as INumericEditor;
                if (editor != null)
                {
                    editor.Increment = value;
                }
            }
        }

        public int DisplayDecimals
        {
            get
            {
                INumericEditor editor = mHostedEditor as INumericEditor;
                if (editor != null)
                {
                    return editor.DisplayDecimals;
                }
                return 0;
            }
            set
            {
                INumericEditor editor = mHostedEditor as INumericEditor;
                if (editor != null)
                {
                    editor.DisplayDecimals = value;
                }
            }
        }


        public System.Action<ConfigParameter, System.Reflection.MemberInfo> InitializeEditor { get; set; }
    }
}
