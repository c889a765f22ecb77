using System;
using System.Windows.Forms;

namespace Telmevio.Controls.Dialogs
{
    partial class InputDialog : Form
    {
        private System.ComponentModel.IContainer components = null;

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
            labelText = new DevExpress.XtraEditors.LabelControl();
            btnOk = new DevExpress.XtraEditors.SimpleButton();
            btnCancel = new DevExpress.XtraEditors.SimpleButton();
            txtInput = new DevExpress.XtraEditors.TextEdit();
            ((System.ComponentModel.ISupportInitialize)(txtInput.Properties)).BeginInit();
            SuspendLayout();

            labelText.Location = new System.Drawing.Point(12, 12);
            labelText.Name = "labelText";
            labelText.Size = new System.Drawing.Size(79, 13);
            labelText.TabIndex = 0;
            labelText.Text = "labelControlText";

            btnOk.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            btnOk.DialogResult = DialogResult.OK;
            btnOk.Location = new System.Drawing.Point(186, 86);
            btnOk.Name = "btnOk";
            btnOk.Size = new System.Drawing.Size(75, 23);
            btnOk.TabIndex = 1;
            btnOk.Text = "OK";
            btnOk.Click += new System.EventHandler(btnOk_Click);

            btnCancel.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            btnCancel.DialogResult = DialogResult.Cancel;
            btnCancel.Location = new System.Drawing.Point(267, 86);
            btnCancel.Name = "btnCancel";
            btnCancel.Size = new System.Drawing.Size(75, 23);
            btnCancel.TabIndex = 2;
            btnCancel.Text = "Cancel";
            btnCancel.Click += new System.EventHandler(btnCancel_Click);

            txtInput.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            txtInput.Location = new System.Drawing.Point(12, 52);
            txtInput.Name = "txtInput";
            txtInput.Size = new System.Drawing.Size(330, 20);
            txtInput.TabIndex = 3;
            txtInput.EditValueChanging += new DevExpress.XtraEditors.Controls.ChangingEventHandler(txtInput_EditValueChanging);

            AcceptButton = btnOk;
            AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            CancelButton = btnCancel;
            ClientSize = new System.Drawing.Size(354, 121);
            Controls.Add(txtInput);
            Controls.Add(btnCancel);
            Controls.Add(btnOk);
            Controls.Add(labelText);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            MinimumSize = new System.Drawing.Size(370, 160);
            Name = "InputDialog";
            StartPosition = FormStartPosition.CenterParent;
            Text = "Input Dialog";
            Activated += new System.EventHandler(InputDialog_Activated);
            FormClosing += new FormClosingEventHandler(InputDialog_FormClosing);
            ((System.ComponentModel.ISupportInitialize)(txtInput.Properties)).EndInit();
            ResumeLayout(false);
            PerformLayout();
        }

        private DevExpress.XtraEditors.LabelControl labelText;
        private DevExpress.XtraEditors.SimpleButton btnOk;
        private DevExpress.XtraEditors.SimpleButton btnCancel;
        private DevExpress.XtraEditors.TextEdit txtInput;
    }
}
