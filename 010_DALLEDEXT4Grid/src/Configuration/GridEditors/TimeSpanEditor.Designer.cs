using DALLEDEX.T4Grid.UserEdit;
using DALLEDEX.T4Grid.UserEdit.Editors;

namespace DALLEDEX.T4Grid.Configuration.GridEditors
{
    partial class TimeSpanEditor
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.textBox1 = new CellTextDisplay();
            this.mPopupButton = new DALLEDEX.T4Grid.Controls.FlatButton();
            this.SuspendLayout();
            // 
            // textBox1
            // 
            this.textBox1.BackColor = System.Drawing.SystemColors.Window;
            this.textBox1.Location = new System.Drawing.Point(12, 1);
            this.textBox1.Name = "textBox1";
            this.textBox1.Size = new System.Drawing.Size(165, 13);
            this.textBox1.TabIndex = 3;
            this.textBox1.Text = "09:00 - 22:00";
            this.textBox1.TextAlignment = TextAlignment.GeneralMiddle;
            // 
            // mPopupButton
            // 
            this.mPopupButton.Location = new System.Drawing.Point(183, 0);
            this.mPopupButton.Name = "mPopupButton";
            this.mPopupButton.Size = new System.Drawing.Size(22, 23);
            this.mPopupButton.TabIndex = 2;
            this.mPopupButton.Text = "...";
            // 
            // SessionTimeEditor
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.textBox1);
            this.Controls.Add(this.mPopupButton);
            this.Name = "SessionTimeEditor";
            this.Size = new System.Drawing.Size(224, 27);
            this.ResumeLayout(false);

        }

        #endregion

        private CellTextDisplay textBox1;
        private Controls.FlatButton mPopupButton;
    }
}
