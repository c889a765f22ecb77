namespace Telmevio.Docuware
{
    partial class BetterKeywordFieldControl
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

        #region Component Designer generated code

        private void InitializeComponent()
        {
            this.checkIsSelective = new DevExpress.XtraEditors.CheckEdit();
            this.editLeftValue = new DevExpress.XtraEditors.TokenEdit();
            ((System.ComponentModel.ISupportInitialize)(this.checkIsSelective.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.editLeftValue.Properties)).BeginInit();
            this.SuspendLayout();
            // 
            // checkIsSelective
            // 
            this.checkIsSelective.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.checkIsSelective.Location = new System.Drawing.Point(401, 3);
            this.checkIsSelective.Name = "checkIsSelective";
            this.checkIsSelective.Properties.Caption = "";
            this.checkIsSelective.Size = new System.Drawing.Size(20, 19);
            this.checkIsSelective.TabIndex = 2;
            // 
            // editLeftValue
            // 
            this.editLeftValue.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right)));
            this.editLeftValue.EditValue = "";
            this.editLeftValue.Location = new System.Drawing.Point(3, 3);
            this.editLeftValue.Name = "editLeftValue";
            this.editLeftValue.Properties.EditMode = DevExpress.XtraEditors.TokenEditMode.Manual;
            this.editLeftValue.Properties.EditValueChangedDelay = 50;
            this.editLeftValue.Properties.EditValueSeparatorChar = ';';
            this.editLeftValue.Properties.MaxExpandLines = 1;
            this.editLeftValue.Properties.Separators.AddRange(new string[] {
            ";",
            ","});
            this.editLeftValue.Properties.TokenGlyphLocation = DevExpress.XtraEditors.TokenEditGlyphLocation.Right;
            this.editLeftValue.Size = new System.Drawing.Size(392, 20);
            this.editLeftValue.TabIndex = 4;
            // 
            // BetterKeywordFieldControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.editLeftValue);
            this.Controls.Add(this.checkIsSelective);
            this.Name = "BetterKeywordFieldControl";
            this.Size = new System.Drawing.Size(427, 29);
            ((System.ComponentModel.ISupportInitialize)(this.checkIsSelective.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.editLeftValue.Properties)).EndInit();
            this.ResumeLayout(false);
        }

        #endregion

        private DevExpress.XtraEditors.CheckEdit checkIsSelective;
        private DevExpress.XtraEditors.TokenEdit editLeftValue;
    }
}
