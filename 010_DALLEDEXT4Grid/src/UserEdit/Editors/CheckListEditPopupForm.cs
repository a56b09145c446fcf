/*
 * A popup form that lists CheckListItem entries in a CheckedListBox, with an Ok button that closes
 * it as accepted. SetValue fills the list with copies of the given items, so the caller's
 * CheckList is not changed while the user edits. GetValue returns a new CheckList. After Ok, each
 * item takes the check mark shown in the box; otherwise the items keep the checks they were loaded
 * with. Unless Ok was clicked, PopupResult is Cancel.
 */
using DALLEDEX.T4Grid.Controls;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace DALLEDEX.T4Grid.UserEdit.Editors;

public class CheckListEditPopupForm : System.Windows.Forms.Form, IPopupEditorForm
{
    private bool mblnConfirmed;

    private System.ComponentModel.IContainer components = null;

    /// <summary>
    /// Items are shown through CheckListItem.ToString, as short name, dash and description.
    /// </summary>
    internal System.Windows.Forms.CheckedListBox CheckedListBox1;
    private FlatButton btnAccept;
    private System.Windows.Forms.Panel pnlBottom;

    public CheckListEditPopupForm() : base()
    {
        this.InitializeComponent();
        this.MinimumSize = new Size(100, 200);
    }

    private void clbGreeks_ItemCheck(object sender, ItemCheckEventArgs e)
    {
    }

    private void btnAccept_Click(Object sender, System.EventArgs e)
    {
        // This flag is what turns GetValue and PopupResult into the accepted outcome.
        this.mblnConfirmed = true;
        this.Close();
    }

    public object GetValue()
    {
        CheckList chklist = new CheckList();
        if (this.mblnConfirmed)
        {
            for (int i = 0; i <= this.CheckedListBox1.Items.Count - 1; i++)
            {
                CheckListItem li = (CheckListItem)this.CheckedListBox1.Items[i];
                // Copies the visible check mark into the item itself, since the list box keeps
                // check state apart from the item objects.
                li.Checked = this.CheckedListBox1.GetItemChecked(i);
                chklist.Add(li);
            }
        }
        else
        {
            for (int i = 0; i <= this.CheckedListBox1.Items.Count - 1; i++)
            {
                chklist.Add((CheckListItem)this.CheckedListBox1.Items[i]);
            }
        }

        return chklist;
    }

    public PopupResult PopupResult
    {
        get
        {
            if (this.mblnConfirmed)
            {
                return DALLEDEX.T4Grid.UserEdit.Editors.PopupResult.Accepted;
            }
            else
            {
                return DALLEDEX.T4Grid.UserEdit.Editors.PopupResult.Cancel;
            }
        }

    }

    /// <summary>
    /// ToString lists the short names of checked items separated by single spaces, or "(none)" when
    /// none is checked. Items A checked, B unchecked and C checked give "A C".
    /// </summary>
    public class CheckList : List<CheckListItem>
    {
        public override string ToString()
        {
            string retv = "(none)";

            foreach (CheckListItem cv in this)
            {
                if (cv.Checked)
                {
                    if (retv == "(none)")
                    {
                        retv = cv.ShortName;
                    }
                    else
                    {
                        retv = string.Format("{0} {1}", retv, cv.ShortName);
                    }
                }
            }

            return retv;
        }

    }

    public class CheckListItem
    {
        public readonly string Name;
        public readonly string ShortName;
        public readonly string Description;

        private bool mblnChecked;
        private object moTag;

        public CheckListItem(
            string name,
            string description = "",
            string shortname = "",
            bool @checked = false,
            object tag = null)
        {
            this.Name = name;
            this.ShortName = shortname;
            this.Description = description;

            this.moTag = tag;
            this.mblnChecked = @checked;
        }

        public bool Checked
        {
            get
            {
                return this.mblnChecked;
            }

            set
            {
                this.mblnChecked = value;
            }
        }

        public object Tag
        {
            get
            {
                return this.moTag;
            }

            set
            {
                this.moTag = value;
            }
        }

        public override string ToString()
        {
            return string.Format("{0} - {1}", this.ShortName, this.Description);
        }
    }

    public void SetValue(object val)
    {
        // The list is cleared first, so a null or non-CheckList value leaves it empty.
        this.CheckedListBox1.Items.Clear();

        if (val != null)
        {
            CheckList chlist = val as CheckList;
            if (chlist != null)
            {
                // BeginUpdate, with EndUpdate in the finally block, keeps the list from redrawing
                // for each item. A failure part way is traced and leaves the items added so far.
                this.CheckedListBox1.BeginUpdate();

                try
                {
                    foreach (CheckListItem li in chlist)
                    {
                        CheckListItem newLi = new CheckListItem(li.Name, li.Description, li.ShortName, li.Checked, li.Tag);
                        // Each item is added with its own Checked value as the box's initial check
                        // mark.
                        this.CheckedListBox1.Items.Add(newLi, newLi.Checked);
                    }
                }
                catch (Exception e)
                {
                    Tracing.ErrorTrace("CheckListEditPopupForm.SetValue(), Error: {0}", e);
                }
                finally
                {
                    this.CheckedListBox1.EndUpdate();
                }
            }
        }
    }

    /// <summary>
    /// Reports no point as part of the form's extra area.
    /// </summary>
    public bool ContainsExPoint(Point pt)
    {
        return false;
    }

    public event EventHandler ValueUpdated;

    private void OnValueUpdated()
    {
        if (ValueUpdated != null)
        {
            try
            {
                ValueUpdated(this, EventArgs.Empty);
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("CheckListEditPopupForm.OnValueUpdated(), Event handler raised an unhandled exception: {0}",
                                   e);
            }
        }
    }

    protected override void Dispose(bool disposing)
    {
        if (disposing && this.components != null)
        {
            this.components.Dispose();
        }

        base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
        this.CheckedListBox1 = new System.Windows.Forms.CheckedListBox();
        this.btnAccept = new FlatButton();
        this.pnlBottom = new System.Windows.Forms.Panel();
        this.pnlBottom.SuspendLayout();
        this.SuspendLayout();
        //
        // CheckedListBox1
        //
        this.CheckedListBox1.CheckOnClick = true;
        this.CheckedListBox1.Dock = System.Windows.Forms.DockStyle.Fill;
        this.CheckedListBox1.IntegralHeight = false;
        this.CheckedListBox1.Location = new System.Drawing.Point(0, 0);
        this.CheckedListBox1.Name = "CheckedListBox1";
        this.CheckedListBox1.Size = new System.Drawing.Size(184, 232);
        this.CheckedListBox1.TabIndex = 2;
        this.CheckedListBox1.TabStop = false;
        //
        // btnAccept
        //
        this.btnAccept.Anchor = System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right;
        this.btnAccept.Location = new System.Drawing.Point(132, 7);
        this.btnAccept.Name = "btnAccept";
        this.btnAccept.Size = new System.Drawing.Size(48, 17);
        this.btnAccept.TabIndex = 3;
        this.btnAccept.TabStop = false;
        this.btnAccept.Text = "Ok";
        this.btnAccept.UseVisualStyleBackColor = true;
        this.btnAccept.Click += new System.EventHandler(this.btnAccept_Click);
        //
        // pnlBottom
        //
        this.pnlBottom.Controls.Add(this.btnAccept);
        this.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom;
        this.pnlBottom.Location = new System.Drawing.Point(0, 232);
        this.pnlBottom.Name = "pnlBottom";
        this.pnlBottom.Size = new System.Drawing.Size(184, 30);
        this.pnlBottom.TabIndex = 4;
        //
        // CheckListEditPopupForm
        //
        this.AcceptButton = this.btnAccept;
        this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.ClientSize = new System.Drawing.Size(184, 262);
        this.ControlBox = false;
        this.Controls.Add(this.CheckedListBox1);
        this.Controls.Add(this.pnlBottom);
        this.MaximizeBox = false;
        this.MinimizeBox = false;
        this.Name = "CheckListEditPopupForm";
        this.ShowInTaskbar = false;
        this.pnlBottom.ResumeLayout(false);
        this.ResumeLayout(false);
    }
}
