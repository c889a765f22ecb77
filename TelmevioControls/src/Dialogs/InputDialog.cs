/*
 * Shows a modal prompt with a caption above a text box and returns the typed text, keeping OK
 * enabled only while the text reaches MinimumLength. The Value and MinimumLength setters recompute
 * the OK state directly, and while the user types, the edit-changing handler recomputes it from
 * the pending text. Any close other than OK is reported as Cancel.
 */
using System.Windows.Forms;

namespace Telmevio.Controls.Dialogs
{
    public sealed partial class InputDialog : Form
    {
        public string Caption
        {
            get { return labelText.Text; }
            set { labelText.Text = value; }
        }
        public string Value
        {
            get { return txtInput.Text; }
            set
            {
                txtInput.Text = value;
                // Keeps the OK state in step when the text is set from code rather than typed.
                btnOk.Enabled = CheckMinimumLength();
            }
        }

        private int _minimumLength;
        public int MinimumLength
        {
            get => _minimumLength;
            set
            {
                _minimumLength = value;
                btnOk.Enabled = CheckMinimumLength();
            }
        }

        public InputDialog()
        {
            InitializeComponent();
            Caption = string.Empty;
            // Runs the length check once, so with the default minimum of 0 OK starts enabled.
            Value = string.Empty;
        }

        public InputDialog(string dialogTitle, string caption, string value)
            : this()
        {
            Text = dialogTitle;
            Caption = caption;
            Value = value;
        }

        private void btnOk_Click(object sender, System.EventArgs e)
        {
            DialogResult = DialogResult.OK;
            Close();
        }

        private void btnCancel_Click(object sender, System.EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            Close();
        }

        private void InputDialog_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Callers only need to test for OK, since every other way of closing becomes Cancel.
            if (DialogResult != DialogResult.OK)
                DialogResult = DialogResult.Cancel;
        }

        private void InputDialog_Activated(object sender, System.EventArgs e)
        {
            txtInput.Focus();
            txtInput.SelectAll();
        }

        private bool CheckMinimumLength()
        {
            // A minimum of zero or less turns the check off; with a minimum of 3, "ab" gives
            // false.
            if (MinimumLength <= 0) return true;
            return Value.Length >= MinimumLength;
        }

        private void txtInput_EditValueChanging(object sender, DevExpress.XtraEditors.Controls.ChangingEventArgs e)
        {
            // The control's Text still holds the old text during this event, so the check reads
            // e.NewValue; Convert.ToString turns null into an empty string.
            string newValue = System.Convert.ToString(e.NewValue);
            btnOk.Enabled = MinimumLength <= 0 || newValue.Length >= MinimumLength;
        }
    }
}
