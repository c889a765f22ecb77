/*
 * Builds, in code, a small fixed-size dialog that offers "overwrite" and, only when a current
 * version is given, "new version" with a version editor below it. Layout is stacked top-down with
 * a running offset. The buttons and client size are derived from where the last control ends. The
 * choice is read back through Result and NewVersion after ShowDialog, which routes through
 * DialogThread so the form gets an STA thread.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using Telmevio.Docuware.Dialogs;

namespace Telmevio.Docuware
{
    /// <summary>
    /// Asks what becomes of a document whose local copy was changed: overwrite it, or (with a
    /// version) store a new version with the number and comment chosen here.
    /// </summary>
    public class DocumentChangedDialog : XtraForm
    {
        /// <summary>
        /// Shows whatever FileName is set to, at the top left.
        /// </summary>
        private readonly LabelControl _fileName = new LabelControl { Location = new Point(12, 12), AutoSize = true };
        private readonly RadioButton _overwrite = new RadioButton { Text = "Overwrite the document", AutoSize = true };
        private readonly RadioButton _newVersion = new RadioButton { Text = "Store a new version", AutoSize = true };
        /// <summary>
        /// Null when no current version was given, so NewVersion is then null too.
        /// </summary>
        private readonly DocumentVersionControl _versionControl;

        /// <summary>
        /// With a null current version only the overwrite option is built.
        /// </summary>
        public DocumentChangedDialog() : this(null, null, DocumentChangedDialogMode.Version)
        {
        }

        public DocumentChangedDialog(DocumentVersion currentVersion, DocumentVersion newVersion, DocumentChangedDialogMode mode)
        {
            Text = "Document changed";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            // Running vertical offset: overwrite sits at 40, a new-version option at 64, the
            // version control at 90, and the buttons 12 below whatever ends last (52 without a
            // version).
            int top = 40;
            _overwrite.Location = new Point(12, top);
            Controls.AddRange(new Control[] { _fileName, _overwrite });
            if (currentVersion != null)
            {
                _newVersion.Location = new Point(12, top += 24);
                _versionControl = new DocumentVersionControl(currentVersion, currentVersion) { Location = new Point(12, top += 26) };
                // The editor starts at the proposed new version, falling back to the current one.
                _versionControl.Version = newVersion ?? currentVersion;
                // The version editor is usable only while "new version" is selected.
                _newVersion.CheckedChanged += (sender, e) => _versionControl.Enabled = _newVersion.Checked;
                Controls.AddRange(new Control[] { _newVersion, _versionControl });
                top += _versionControl.Height;
                // Set after the handler is attached so the version editor starts enabled; the
                // radio buttons share a container, so overwrite is left unchecked.
                _newVersion.Checked = true;
            }
            else
                _overwrite.Checked = true;
            var ok = new SimpleButton { Text = "OK", DialogResult = DialogResult.OK, Location = new Point(12, top + 12) };
            var cancel = new SimpleButton { Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new Point(ok.Right + 6, top + 12) };
            Controls.AddRange(new Control[] { ok, cancel });
            AcceptButton = ok;
            CancelButton = cancel;
            // At least 360 wide, or the version control's width plus 12-pixel margins on both
            // sides; height ends 12 below the buttons.
            ClientSize = new Size(Math.Max(360, (_versionControl?.Width ?? 0) + 24), ok.Bottom + 12);
        }

        public string FileName
        {
            get => _fileName.Text;
            set => _fileName.Text = value;
        }

        /// <summary>The version chosen for a new version.</summary>
        public DocumentVersion NewVersion => _versionControl?.Version;

        /// <summary>
        /// When no version was offered, _newVersion is never checked, so the result is always
        /// Overwrite.
        /// </summary>
        public DocumentChangedDialogResult Result => _newVersion.Checked ? DocumentChangedDialogResult.NewVersion : DocumentChangedDialogResult.Overwrite;

        /// <summary>Shown on a thread that can hold a window, also when asked from a worker thread.</summary>
        public new DialogResult ShowDialog()
        {
            // Hides Form.ShowDialog with "new", so only calls through a DocumentChangedDialog
            // reference take this thread-aware path.
            return DialogThread.Run(() => base.ShowDialog());
        }
    }
}
