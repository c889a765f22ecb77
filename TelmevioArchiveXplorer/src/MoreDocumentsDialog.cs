/*
 * Modal dialog that asks how many more documents to show. Show more and Show all close it with OK,
 * Cancel or Escape closes it with Cancel, and the caller reads DocumentCount after it returns.
 */
using System;
using System.Windows.Forms;

namespace Telmevio.ArchiveXplorer
{
  public class MoreDocumentsDialog : Form
  {
    private Button btnShowMore;
    private Button btnShowAll;
    private Button btnCancel;
    private Label label1;
    private System.ComponentModel.IContainer components = null;
    private NumericUpDown numberOfDocuments;
    /// <summary>
    /// 0 stands for all documents, and negative values are stored as 0. Maximum is Int32.MaxValue,
    /// so every value fits.
    /// </summary>
    public int DocumentCount
    {
      get
      {
        return Convert.ToInt32(numberOfDocuments.Value);
      }
      set
      {
        numberOfDocuments.Value = value < 0 ? 0 : value;
      }
    }

    public MoreDocumentsDialog()
    {
      InitializeComponent();
      numberOfDocuments.Minimum = 0;
      // NumericUpDown throws when Value exceeds Maximum, whose default is 100, so without this
      // bound setting DocumentCount above 100 would fail.
      numberOfDocuments.Maximum = int.MaxValue;
    }

    private void btnShowMore_Click(object sender, EventArgs e)
    {
      // Setting DialogResult closes a modal form, and Enter also lands here because btnShowMore is
      // the AcceptButton.
      DialogResult = DialogResult.OK;
    }

    /// <summary>
    /// Show all is reported as OK with a count of 0, so callers cannot tell it apart from Show more
    /// with 0 entered.
    /// </summary>
    private void btnShowAll_Click(object sender, EventArgs e)
    {
      DocumentCount = 0;
      DialogResult = DialogResult.OK;
    }

    private void btnCancel_Click(object sender, EventArgs e)
    {
      // btnCancel already carries DialogResult.Cancel from the designer, so this assignment
      // repeats it.
      DialogResult = DialogResult.Cancel;
    }

    protected override void Dispose(bool disposing)
    {
      if (disposing && (components != null))
      {
        components.Dispose();
      }
      base.Dispose(disposing);
    }

    #region Vom Windows Form-Designer generierter Code

    /// <summary>
    /// Erforderliche Methode für die Designerunterstützung.
    /// Der Inhalt der Methode kann nicht mit dem Code-Editor geändert werden.
    /// </summary>
    private void InitializeComponent()
    {
      this.btnShowMore = new System.Windows.Forms.Button();
      this.btnShowAll = new System.Windows.Forms.Button();
      this.btnCancel = new System.Windows.Forms.Button();
      this.label1 = new System.Windows.Forms.Label();
      this.numberOfDocuments = new System.Windows.Forms.NumericUpDown();
      ((System.ComponentModel.ISupportInitialize)(this.numberOfDocuments)).BeginInit();
      this.SuspendLayout();
      // 
      // btnShowMore
      // 
      this.btnShowMore.Location = new System.Drawing.Point(12, 111);
      this.btnShowMore.Name = "btnShowMore";
      this.btnShowMore.Size = new System.Drawing.Size(75, 23);
      this.btnShowMore.TabIndex = 0;
      this.btnShowMore.Text = "Show more";
      this.btnShowMore.UseVisualStyleBackColor = true;
      this.btnShowMore.Click += new System.EventHandler(this.btnShowMore_Click);
      // 
      // btnShowAll
      // 
      this.btnShowAll.Location = new System.Drawing.Point(93, 111);
      this.btnShowAll.Name = "btnShowAll";
      this.btnShowAll.Size = new System.Drawing.Size(75, 23);
      this.btnShowAll.TabIndex = 0;
      this.btnShowAll.Text = "Show all";
      this.btnShowAll.UseVisualStyleBackColor = true;
      this.btnShowAll.Click += new System.EventHandler(this.btnShowAll_Click);
      // 
      // btnCancel
      // 
      this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
      this.btnCancel.Location = new System.Drawing.Point(225, 111);
      this.btnCancel.Name = "btnCancel";
      this.btnCancel.Size = new System.Drawing.Size(75, 23);
      this.btnCancel.TabIndex = 0;
      this.btnCancel.Text = "Cancel";
      this.btnCancel.UseVisualStyleBackColor = true;
      this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
      // 
      // label1
      // 
      this.label1.Location = new System.Drawing.Point(12, 9);
      this.label1.Name = "label1";
      this.label1.Size = new System.Drawing.Size(288, 44);
      this.label1.TabIndex = 1;
      this.label1.Text = "Please enter the number of documents you want to see or click Show all to display" +
          " all documents. 0 (zero) means all documents.";
      // 
      // numberOfDocuments
      // 
      this.numberOfDocuments.Location = new System.Drawing.Point(93, 56);
      this.numberOfDocuments.Name = "numberOfDocuments";
      this.numberOfDocuments.Size = new System.Drawing.Size(120, 20);
      this.numberOfDocuments.TabIndex = 3;
      // 
      // MoreDocumentsDialog
      // 
      this.AcceptButton = this.btnShowMore;
      this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.CancelButton = this.btnCancel;
      this.ClientSize = new System.Drawing.Size(311, 146);
      this.ControlBox = false;
      this.Controls.Add(this.numberOfDocuments);
      this.Controls.Add(this.label1);
      this.Controls.Add(this.btnCancel);
      this.Controls.Add(this.btnShowAll);
      this.Controls.Add(this.btnShowMore);
      this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
      this.MaximizeBox = false;
      this.MinimizeBox = false;
      this.Name = "MoreDocumentsDialog";
      this.ShowIcon = false;
      this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
      this.Text = "Show more documents";
      ((System.ComponentModel.ISupportInitialize)(this.numberOfDocuments)).EndInit();
      this.ResumeLayout(false);

    }

    #endregion
  }
}
