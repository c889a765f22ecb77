/*
 * An editor for choosing a document's new major and minor version and comment, beside the
 * read-only current version. Spin edits build a candidate version, store it in both spins' Tags
 * and run the validation provider, whose rule compares against MinimumVersion. A rejected edit
 * restores the accepted version to the Tags and cancels the change. The increment buttons derive
 * the new version from the initial version. VersionChanged is raised after an accepted spin change
 * and after each increment. _suppressEvents silences the spin handlers while the control writes
 * its own values.
 */
using System;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.DXErrorProvider;
using Telmevio.Common;
using Telmevio.Docuware.Properties;
using Telmevio.Docuware.Validation;
using EventArgs = System.EventArgs;

namespace Telmevio.Docuware
{
    public partial class DocumentVersionControl : XtraUserControl
    {
        /// <summary>
        /// True while the control writes spin values itself, so the Changing and Changed handlers
        /// skip validation and events.
        /// </summary>
        private bool _suppressEvents;
        private DocumentVersion _initialVersion;
        private DocumentVersion _version = new DocumentVersion();
        private DocumentVersion _minimumVersion = new DocumentVersion();

        public DocumentVersionControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Without a given minimum, a default DocumentVersion serves as the minimum.
        /// </summary>
        public DocumentVersionControl(DocumentVersion versionInfo)
            : this(versionInfo, new DocumentVersion())
        {

        }

        public DocumentVersionControl(DocumentVersion versionInfo, DocumentVersion minimumDocumentVersion)
            : this()
        {
            // _version is the caller's object, shown in the spins and the comment box. Spin edits
            // replace it with a new instance, while comment edits change it in place.
            Version = versionInfo;
            // Copies only major and minor, so the initial version carries no comment.
            InitialVersion = new DocumentVersion(versionInfo.Major, versionInfo.Minor);

            _minimumVersion = minimumDocumentVersion;
            // Runs after the minimum is stored, because the rule is built from it.
            ApplyValidationRule();
        }

        public DocumentVersion Version
        {
            // Copies the comment box text into the version before returning it.
            get
            {
                _version.Comment = txtComment.Text;
                return _version ?? (_version = new DocumentVersion());
            }
            set
            {
                // Keeps the caller's reference and writes spins and comment with handlers
                // silenced, then puts the version in the spin Tags.
                _version = value;

                _suppressEvents = true;
                spinMajor.Value = _version.Major;
                spinMinor.Value = _version.Minor;
                txtComment.Text = _version.Comment;
                ApplyVersionToControls(_version);

                _suppressEvents = false;
            }
        }

        public DocumentVersion MinimumVersion
        {
            get => _minimumVersion;
            set
            {
                _minimumVersion = value;
                // A null minimum leaves the previously applied rule on the spins.
                if (_minimumVersion != null)
                {
                    ApplyValidationRule();
                }
            }
        }

        /// <summary>
        /// Holds the version for the current document. Useful for setting the minimum versions for incrementation.
        /// </summary>
        public DocumentVersion InitialVersion
        {
            get => _initialVersion;
            set
            {
                // A null value becomes a default version. The copy placed in txtCurrentMajor.Tag
                // is the base that both increment buttons read.
                _initialVersion = value ?? new DocumentVersion();
                txtCurrentMajor.EditValue = _initialVersion.Major;
                txtCurrentMinor.EditValue = _initialVersion.Minor;

                // avoid referencing version would change initial properties
                txtCurrentMajor.Tag = new DocumentVersion(_initialVersion.Major, _initialVersion.Minor);
            }
        }

        public event EventHandler<EventArgs<DocumentVersion>> VersionChanged;

        protected virtual void OnVersionChanged(DocumentVersion documentVersion)
        {
            if (VersionChanged != null)
                VersionChanged(this, new EventArgs<DocumentVersion>(documentVersion));
        }

        /// <summary>
        /// Negative input is clamped to 0 for the candidate: with minor 3 and major set to -1, the
        /// candidate is 0.3 with the current comment. The candidate goes into the Tags before
        /// Validate runs.
        /// </summary>
        void spinMajor_EditValueChanging(object sender, ChangingEventArgs e)
        {
            if (_suppressEvents)
                return;

            decimal major = Convert.ToDecimal(e.NewValue);
            if (major < 0)
                major = 0;

            DocumentVersion version = new DocumentVersion(major, spinMinor.Value, txtComment.Text);
            ApplyVersionToControls(version);
            if (!validationProvider.Validate((Control)sender))
            {
                ApplyVersionToControls(_version);
                e.Cancel = true;
            }
            else
                _version = version;
        }

        void spinMinor_EditValueChanging(object sender, ChangingEventArgs e)
        {
            if (_suppressEvents)
                return;

            // Same steps as the major handler, with the current major kept and the minor clamped
            // at 0.
            decimal minor = Convert.ToDecimal(e.NewValue);
            if (minor < 0)
                minor = 0;

            DocumentVersion version = new DocumentVersion(spinMajor.Value, minor, txtComment.Text);
            ApplyVersionToControls(version);
            if (!validationProvider.Validate((Control)sender))
            {
                ApplyVersionToControls(_version);
                e.Cancel = true;
            }
            else
                _version = version;
        }

        /// <summary>
        /// Runs after an accepted Changing, so _version already holds the new candidate.
        /// </summary>
        private void MajorMinor_EditValueChanged(object sender, EventArgs e)
        {
            if (_suppressEvents)
                return;

            OnVersionChanged(_version);
        }

        #region btnIncrementMajor_Click

        private void btnIncrementMajor_Click(object sender, EventArgs e)
        {
            _suppressEvents = true;
            // Builds the result from the initial version, not the spins, so repeated clicks yield
            // the same version.
            Version = ((DocumentVersion)txtCurrentMajor.Tag).NextMajor(false);
            OnVersionChanged(_version);
            _suppressEvents = false;
        }

        #endregion

        #region btnIncrementMinor_Click

        private void btnIncrementMinor_Click(object sender, EventArgs e)
        {
            _suppressEvents = true;
            Version = ((DocumentVersion)txtCurrentMajor.Tag).NextMinor();
            OnVersionChanged(_version);
            _suppressEvents = false;
        }

        #endregion

        /// <summary>
        /// One rule instance, a warning that compares against the minimum with LessOrEqual, is
        /// attached to both spins, and its message includes the minimum.
        /// </summary>
        private void ApplyValidationRule()
        {
            if (_minimumVersion == null)
                return;

            DocumentVersionValidationRule minVersionValidationRule = new DocumentVersionValidationRule
            {
                ErrorText = string.Format(Resources.DocumentVersionControl_ApplyValidationRule_VersionIncorrectMessage, _minimumVersion),
                ErrorType = ErrorType.Warning,
                ConditionOperator = ConditionOperator.LessOrEqual,
                ComparisonBaseValue = _minimumVersion
            };
            validationProvider.SetValidationRule(spinMajor, minVersionValidationRule);
            validationProvider.SetValidationRule(spinMinor, minVersionValidationRule);
        }

        /// <summary>
        /// Both spins share one Tag object, so both are checked against the same candidate.
        /// </summary>
        private void ApplyVersionToControls(DocumentVersion version)
        {
            spinMajor.Tag = version;
            spinMinor.Tag = version;
        }

        /// <summary>
        /// Comment edits change _version in place and raise no VersionChanged.
        /// </summary>
        private void txtComment_EditValueChanged(object sender, EventArgs e)
        {
            if (_version != null)
                _version.Comment = txtComment.Text;
        }
    }
}
