namespace Telmevio.Docuware
{
    partial class DocumentVersionControl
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
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DocumentVersionControl));
            this.labelNewVersion = new DevExpress.XtraEditors.LabelControl();
            this.spinMajor = new DevExpress.XtraEditors.SpinEdit();
            this.labelCurrentVersion = new DevExpress.XtraEditors.LabelControl();
            this.spinMinor = new DevExpress.XtraEditors.SpinEdit();
            this.txtComment = new DevExpress.XtraEditors.MemoEdit();
            this.groupComment = new DevExpress.XtraEditors.GroupControl();
            this.validationProvider = new DevExpress.XtraEditors.DXErrorProvider.DXValidationProvider(this.components);
            this.labelControl1 = new DevExpress.XtraEditors.LabelControl();
            this.txtCurrentMajor = new DevExpress.XtraEditors.TextEdit();
            this.txtCurrentMinor = new DevExpress.XtraEditors.TextEdit();
            this.labelControl2 = new DevExpress.XtraEditors.LabelControl();
            this.btnIncrementMinor = new DevExpress.XtraEditors.SimpleButton();
            this.btnIncrementMajor = new DevExpress.XtraEditors.SimpleButton();
            this.groupIncrementation = new DevExpress.XtraEditors.GroupControl();
            ((System.ComponentModel.ISupportInitialize)(this.spinMajor.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.spinMinor.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.txtComment.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.groupComment)).BeginInit();
            this.groupComment.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.validationProvider)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.txtCurrentMajor.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.txtCurrentMinor.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.groupIncrementation)).BeginInit();
            this.groupIncrementation.SuspendLayout();
            this.SuspendLayout();
            // 
            // labelNewVersion
            // 
            resources.ApplyResources(this.labelNewVersion, "labelNewVersion");
            this.labelNewVersion.Name = "labelNewVersion";
            // 
            // spinMajor
            // 
            resources.ApplyResources(this.spinMajor, "spinMajor");
            this.spinMajor.Name = "spinMajor";
            this.spinMajor.Properties.AllowNullInput = DevExpress.Utils.DefaultBoolean.False;
            this.spinMajor.Properties.Buttons.AddRange(new DevExpress.XtraEditors.Controls.EditorButton[] {
            new DevExpress.XtraEditors.Controls.EditorButton()});
            this.spinMajor.Properties.IsFloatValue = false;
            this.spinMajor.Properties.Mask.EditMask = resources.GetString("spinMajor.Properties.Mask.EditMask");
            this.spinMajor.EditValueChanged += new System.EventHandler(this.MajorMinor_EditValueChanged);
            this.spinMajor.EditValueChanging += new DevExpress.XtraEditors.Controls.ChangingEventHandler(this.spinMajor_EditValueChanging);
            // 
            // labelCurrentVersion
            // 
            resources.ApplyResources(this.labelCurrentVersion, "labelCurrentVersion");
            this.labelCurrentVersion.Name = "labelCurrentVersion";
            // 
            // spinMinor
            // 
            resources.ApplyResources(this.spinMinor, "spinMinor");
            this.spinMinor.Name = "spinMinor";
            this.spinMinor.Properties.AllowNullInput = DevExpress.Utils.DefaultBoolean.False;
            this.spinMinor.Properties.Buttons.AddRange(new DevExpress.XtraEditors.Controls.EditorButton[] {
            new DevExpress.XtraEditors.Controls.EditorButton()});
            this.spinMinor.Properties.IsFloatValue = false;
            this.spinMinor.Properties.Mask.EditMask = resources.GetString("spinMinor.Properties.Mask.EditMask");
            this.spinMinor.EditValueChanged += new System.EventHandler(this.MajorMinor_EditValueChanged);
            this.spinMinor.EditValueChanging += new DevExpress.XtraEditors.Controls.ChangingEventHandler(this.spinMinor_EditValueChanging);
            // 
            // txtComment
            // 
            resources.ApplyResources(this.txtComment, "txtComment");
            this.txtComment.Name = "txtComment";
            this.txtComment.EditValueChanged += new System.EventHandler(this.txtComment_EditValueChanged);
            // 
            // groupComment
            // 
            resources.ApplyResources(this.groupComment, "groupComment");
            this.groupComment.Controls.Add(this.txtComment);
            this.groupComment.Name = "groupComment";
            // 
            // validationProvider
            // 
            this.validationProvider.ValidationMode = DevExpress.XtraEditors.DXErrorProvider.ValidationMode.Auto;
            // 
            // labelControl1
            // 
            resources.ApplyResources(this.labelControl1, "labelControl1");
            this.labelControl1.Name = "labelControl1";
            // 
            // txtCurrentMajor
            // 
            resources.ApplyResources(this.txtCurrentMajor, "txtCurrentMajor");
            this.txtCurrentMajor.Name = "txtCurrentMajor";
            this.txtCurrentMajor.Properties.Appearance.Options.UseTextOptions = true;
            this.txtCurrentMajor.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center;
            this.txtCurrentMajor.Properties.ReadOnly = true;
            // 
            // txtCurrentMinor
            // 
            resources.ApplyResources(this.txtCurrentMinor, "txtCurrentMinor");
            this.txtCurrentMinor.Name = "txtCurrentMinor";
            this.txtCurrentMinor.Properties.Appearance.Options.UseTextOptions = true;
            this.txtCurrentMinor.Properties.Appearance.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center;
            this.txtCurrentMinor.Properties.ReadOnly = true;
            // 
            // labelControl2
            // 
            resources.ApplyResources(this.labelControl2, "labelControl2");
            this.labelControl2.Name = "labelControl2";
            // 
            // btnIncrementMinor
            // 
            resources.ApplyResources(this.btnIncrementMinor, "btnIncrementMinor");
            this.btnIncrementMinor.Name = "btnIncrementMinor";
            this.btnIncrementMinor.Click += new System.EventHandler(this.btnIncrementMinor_Click);
            // 
            // btnIncrementMajor
            // 
            resources.ApplyResources(this.btnIncrementMajor, "btnIncrementMajor");
            this.btnIncrementMajor.Name = "btnIncrementMajor";
            this.btnIncrementMajor.Click += new System.EventHandler(this.btnIncrementMajor_Click);
            // 
            // groupIncrementation
            // 
            this.groupIncrementation.Controls.Add(this.btnIncrementMajor);
            this.groupIncrementation.Controls.Add(this.btnIncrementMinor);
            resources.ApplyResources(this.groupIncrementation, "groupIncrementation");
            this.groupIncrementation.Name = "groupIncrementation";
            // 
            // DocumentVersionControl
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.groupIncrementation);
            this.Controls.Add(this.txtCurrentMinor);
            this.Controls.Add(this.txtCurrentMajor);
            this.Controls.Add(this.groupComment);
            this.Controls.Add(this.spinMinor);
            this.Controls.Add(this.labelCurrentVersion);
            this.Controls.Add(this.spinMajor);
            this.Controls.Add(this.labelControl2);
            this.Controls.Add(this.labelControl1);
            this.Controls.Add(this.labelNewVersion);
            this.Name = "DocumentVersionControl";
            ((System.ComponentModel.ISupportInitialize)(this.spinMajor.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.spinMinor.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.txtComment.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.groupComment)).EndInit();
            this.groupComment.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.validationProvider)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.txtCurrentMajor.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.txtCurrentMinor.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.groupIncrementation)).EndInit();
            this.groupIncrementation.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        private DevExpress.XtraEditors.LabelControl labelNewVersion;
        private DevExpress.XtraEditors.SpinEdit spinMajor;
        private DevExpress.XtraEditors.LabelControl labelCurrentVersion;
        private DevExpress.XtraEditors.SpinEdit spinMinor;
        private DevExpress.XtraEditors.MemoEdit txtComment;
        private DevExpress.XtraEditors.GroupControl groupComment;
        private DevExpress.XtraEditors.DXErrorProvider.DXValidationProvider validationProvider;
        private DevExpress.XtraEditors.LabelControl labelControl1;
        private DevExpress.XtraEditors.TextEdit txtCurrentMajor;
        private DevExpress.XtraEditors.LabelControl labelControl2;
        private DevExpress.XtraEditors.TextEdit txtCurrentMinor;
        private DevExpress.XtraEditors.SimpleButton btnIncrementMinor;
        private DevExpress.XtraEditors.SimpleButton btnIncrementMajor;
        private DevExpress.XtraEditors.GroupControl groupIncrementation;
    }
}
