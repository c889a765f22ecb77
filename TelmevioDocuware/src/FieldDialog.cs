/*
 * Builds a DocuWare index dialog at load time from the fields the proxy returns for FileCabinetId
 * and DialogId. It picks a control for each field type and fills it from a predefined value or
 * from PresetFieldContent. The controls are laid out as label and editor pairs in split panels,
 * with optional read-only system fields for a set Document. Each field's select list is filled by
 * the proxy, using the current values of all fields as a precondition. Commit and CommitAll
 * collect the values into CommitedFieldContent before closing; any other close goes through an
 * abort path that may prompt and can keep the form open. Properties must be set before the form
 * loads, because Load reads them.
 */
namespace Telmevio.Docuware
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Drawing;
    using System.Linq;
    using System.Text;
    using System.Windows.Forms;

    using Telmevio.Common;
    using Telmevio.Docuware.Controls;
    using DevExpress.Utils;
    using DevExpress.XtraEditors;
    using DevExpress.XtraEditors.Controls;
    using DevExpress.XtraTab;
    using DevExpress.XtraEditors.DXErrorProvider;

    /// <summary>
    /// Editor and search dialogs for DocuWare fields.
    /// </summary>
    public class FieldDialog : XtraForm
    {
        /// <summary>
        /// Same 26-pixel row as FieldControl; a multi-line field takes three rows (78), and each
        /// field is followed by a 2-pixel gap.
        /// </summary>
        private const int FIELD_HEIGHT = 26;
        private const int FIELD_MULTILINE_ROWS = 3;
        private const int FIELD_GAP = 2;

        /// <summary>
        /// Assigned only when committing, so after an abort CommitedFieldContent is null.
        /// </summary>
        private MetadataCollection collCommitedFieldContent;
        private bool _isSearchDialog;
        private bool _ignoreEmptyEntriesVisible;
        /// <summary>
        /// True while code itself changes the ignore-empty check box, so its handler does not show
        /// the confirmation prompt.
        /// </summary>
        private bool _suppressEvents;

        private XtraTabControl tabControlFieldCategories;
        private XtraTabPage pageFields;
        private XtraTabPage pageSystemFields;
        private SimpleButton btnCommit;
        private SimpleButton btnCancel;
        private SplitContainerControl fieldsContainerControl;
        private SimpleButton btnCommitAll;
        private DXValidationProvider validationProvider;
        private SplitContainerControl systemfieldsContainerControl;
        private SplitContainerControl dialogContainerControl;
        private LabelControl labelDialogHeader;
        private SimpleButton btnReset;
        private CheckEdit checkIgnoreEmptyEntries;

        /// <summary>
        /// DmsProxy for accessing a DocuWare service
        /// </summary>
        [Browsable(false)]
        public DocuwareProxyBase DmsProxy { get; set; }

        /// <summary>
        /// File cabinet ID
        /// </summary>
        public string FileCabinetId { get; set; }

        /// <summary>
        /// Dialog ID
        /// </summary>
        public string DialogId
        {
            get ;
            set;
        }

        /// <summary>
        /// Preset field content
        /// </summary>
        [Browsable(false)]
        public MetadataCollection PresetFieldContent { get; set; }

        /// <summary>
        /// DocuWare Document
        /// </summary>
        [Browsable(false)]
        public Document Document { get; set; }

        /// <summary>
        /// Header text to display
        /// </summary>
        public string DialogHeaderText
        {
            get { return dialogHeaderText; }
            set
            {
                dialogHeaderText = value;
                // The bold tags render because labelDialogHeader has AllowHtmlString enabled.
                labelDialogHeader.Text = $"<b>{dialogHeaderText}</b>";
            }
        }

        /// <summary>
        /// Committed field content
        /// </summary>
        public MetadataCollection CommitedFieldContent
        {
            get { return collCommitedFieldContent; }
        }

        /// <summary>
        /// Result of the dialog
        /// </summary>
        public FieldDialogResult Result { get; set; }

        /// <summary>
        /// Indicates whether fields with no content are to be deleted
        /// </summary>
        public bool DeleteEmptyFields 
        {
            // Uses the same check box as IgnoreEmptyEntriesChecked, but its setter does not set
            // _suppressEvents, so setting it to true goes through the confirmation handler.
            get { return checkIgnoreEmptyEntries.Checked; }
            set { checkIgnoreEmptyEntries.Checked = value; } }

        public bool HideSelectiveIndicator { get; set; }

        /// <summary>
        /// Switch the dialog between search and editor mode
        /// </summary>
        public bool IsSearchDialog
        {
            get
            {
                return _isSearchDialog;
            }
            set
            {
                // The field is stored first because the button setters below read IsSearchDialog.
                _isSearchDialog = value;

                if (_isSearchDialog)
                {
                    CommitAllButtonVisible = false;
                    ResetButtonVisible = true;
                    checkIgnoreEmptyEntries.Visible = false;
                }
                else
                {
                    // CommitAll visibility is left as it is here, so switching from search back to
                    // editor mode does not show it again.
                    ResetButtonVisible = false;
                    checkIgnoreEmptyEntries.Visible = _ignoreEmptyEntriesVisible;
                }
            }
        }

        /// <summary>
        /// Hide or show the Ignore Empty Entries checkbox
        /// </summary>
        public bool IgnoreEmptyEntriesVisible
        {
            get
            {
                return _ignoreEmptyEntriesVisible;
            }
            set
            {
                _ignoreEmptyEntriesVisible = value;
                // Shown only when requested and the dialog is not in search mode.
                checkIgnoreEmptyEntries.Visible = _ignoreEmptyEntriesVisible && !_isSearchDialog;
            }
        }
    
        /// <summary>
        /// Checked or unchecked state of the Ignore Empty Entries checkbox
        /// </summary>
        public bool IgnoreEmptyEntriesChecked
        {
            get
            {
                return checkIgnoreEmptyEntries.Checked;
            }
            set
            {
                // The flag brackets the assignment so the CheckedChanged handler returns at once
                // and no prompt appears.
                _suppressEvents = true;

                checkIgnoreEmptyEntries.Checked = value;

                _suppressEvents = false;
            }
        }
        
        /// <summary>
        /// Hide or show the CommitAll button
        /// </summary>
        public bool CommitAllButtonVisible
        {
            get
            {
                return btnCommitAll.Visible;
            }
            set
            {
                // The button can only be shown outside search mode, so set IsSearchDialog before
                // this.
                btnCommitAll.Visible = !IsSearchDialog & value;
            }
        }

        /// <summary>
        /// Hide or show the Reset button for search dialogs
        /// </summary>
        public bool ResetButtonVisible
        {
            get
            {
                return btnReset.Visible;
            }
            set
            {
                // Reset can only be shown in search mode.
                btnReset.Visible = IsSearchDialog & value;
            }
        }


        /// <summary>
        /// When true, closing without committing asks Yes/No/Cancel to decide between AbortAll,
        /// AbortCurrent and staying open.
        /// </summary>
        public bool AbortAllPromptEnabled { get; set; }

        /// <summary>
        /// Hide or show the System Fields tab
        /// </summary>
        public bool SystemFieldsVisible
        {
            get
            {
                return pageSystemFields.PageVisible;
            }
            set
            {
                pageSystemFields.PageVisible = value;
            }
        }

        /// <summary>
        /// Selective fields
        /// </summary>
        public List<string> PreselectedSelectives
        {
            get
            {
                return preselectedSelectives;
            }
            set
            {
                // Load and AddControls both read this list, so it has to be set before the form is
                // shown.
                preselectedSelectives = value;
            }
        }

        /// <summary>
        /// Field to ignore in editor and search dialog. Needed for the ComplementaryField property.
        /// </summary>
        public List<string> IgnoredFields { get; set; }


        /// <summary>
        /// Converted file cabinet ID
        /// </summary>
        private Guid FileCabinetGuid
        {
            // Parsed on every access; a FileCabinetId that is not a GUID string throws.
            get { return new Guid(FileCabinetId); }
        }

        private List<string> preselectedSelectives = new List<string>();

        private List<IFieldControl> fieldControls = new List<IFieldControl>();

        /// <summary>
        /// Initial header text; labelDialogHeader shows it only once DialogHeaderText is set.
        /// </summary>
        private string dialogHeaderText = Properties.Resources.FieldDialog_FieldDialog_DialogTitleEdit;

        private IContainer components = null;

        #region Constructors

        /// <summary>
        /// InitializeComponent has to run first because the property setters work on the designer
        /// controls.
        /// </summary>
        public FieldDialog()
        {
            InitializeComponent();
            this.ResetButtonVisible = false;
        }

        #endregion

        #region Event Handlers

        private void FieldDialog_Load(object sender, EventArgs e)
        {
            // Controls are built only here, on Load, so every input property must already be set.
            List<DocuwareField> fields = this.DmsProxy.GetDialogFields(this.FileCabinetId, this.DialogId);

            foreach (DocuwareField dmsField in fields)
            {
                // ignore ignored fields
                if (IgnoredFields != null && IgnoredFields.Contains(dmsField.DatabaseName))
                    continue;

                // ignore fulltext fields in editor dialog
                if (dmsField.IsFulltext && !IsSearchDialog)
                    continue;

                IFieldControl fieldControl = null;

                // Type checks come first, so a DateTime or Int32 field becomes a date or numeric
                // control even when it is flagged as a keyword. Fulltext fields reach this point
                // only in a search dialog and get a multi-line editor.
                if (dmsField.FieldType == typeof(DateTime))
                    fieldControl = new DateFieldControl(dmsField.HasTime);
                else if (dmsField.FieldType == typeof(Int32))
                    fieldControl = new TextFieldControl(TextFieldControl.Appearance.Numeric);
                else if (dmsField.IsKeyword)
                    fieldControl = new BetterKeywordFieldControl();
                else
                {
                    if (dmsField.IsFulltext)
                        fieldControl = new TextFieldControl(TextFieldControl.Appearance.MultiLine);
                    else
                        fieldControl = new TextFieldControl();
                }

                fieldControl.DmsField = dmsField;
                fieldControl.FieldLabel = dmsField.DisplayName;
                fieldControl.FieldName = dmsField.DatabaseName;
                fieldControl.DmsProxy = this.DmsProxy;
                fieldControl.IsReadOnly = dmsField.IsReadOnly;
                fieldControl.IsSearch = this.IsSearchDialog;
                // Reads the public list, which SetPreselectedSelectives may have replaced.
                fieldControl.IsSelective = this.PreselectedSelectives.Contains(dmsField.DatabaseName);
                fieldControl.HideSelectiveIndicator = this.HideSelectiveIndicator;
                // A length of 0 or less means no limit; text controls then cap it at 32767.
                fieldControl.MaxInputLength = (dmsField.FieldLength > 0) ? dmsField.FieldLength : int.MaxValue;
                fieldControl.ValidationProvider = this.validationProvider;
                
                // set field content to predefined field value if it is set - otherwise take the field content from ArchiveFields
                if (!string.IsNullOrWhiteSpace(dmsField.PredefinedValue))
                    fieldControl.LeftValue = dmsField.PredefinedValue;
                else if (this.PresetFieldContent != null && this.PresetFieldContent.Contains(fieldControl.FieldName))
                    fieldControl.LeftValue = this.PresetFieldContent[fieldControl.FieldName].FieldValue;
                
                // Only these controls take part in commit, reset and select-list preconditions;
                // the system field controls are kept separately.
                fieldControls.Add(fieldControl);
            }

            // Regular fields fill the first tab; system fields are added only when a Document is
            // set.
            this.AddControls(fieldsContainerControl, fieldControls);
            this.AddSystemFields();

            if (IsSearchDialog)
            {
                this.Text = Properties.Resources.FieldDialog_FieldDialog_DialogTitleSearch;
                btnCommit.Text = Properties.Resources.FieldDialog_FieldDialog_CommitButtonSearch;
                // Collapsing Panel1 hides the header label and the ignore-empty check box in
                // search mode.
                this.dialogContainerControl.Collapsed = true;
            }
            else
            {
                this.Text = Properties.Resources.FieldDialog_FieldDialog_DialogTitleEdit;
                this.dialogContainerControl.Collapsed = false;
                HideSplitter(this.dialogContainerControl);
            }

        }

        private void FieldDialog_Shown(object sender, EventArgs e)
        {
            // Toggling TopMost brings the dialog in front of other windows once, without keeping
            // it on top.
            this.TopMost = true;
            this.Focus();
            this.BringToFront();
            this.TopMost = false;
        }
        private void FieldDialog_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Commit and CommitAll set Result before closing and pass through; Cancel, the window
            // close box and Escape all go through the abort path, whose false result keeps the
            // form open.
            if (this.Result != FieldDialogResult.Commit && this.Result != FieldDialogResult.CommitAll)
            {
                e.Cancel = !this.AbortAndCloseDialog();
            }
        }

        /// <summary>
        /// Clear input and precondition when the Reset button is clicked
        /// </summary>
        private void btnReset_Click(object sender, EventArgs e)
        {
            this.ClearFields();
        }

        /// <summary>
        /// Commit the values in the fields
        /// </summary>
        private void btnCommit_Click(object sender, EventArgs e)
        {
            // Result must be set before the close so FormClosing treats it as a commit.
            this.Result = FieldDialogResult.Commit;
            this.CommitAndCloseDialog();
        }

        /// <summary>
        /// Commit the values in the fields with the CommitAll result
        /// </summary>
        private void btnCommitAll_Click(object sender, EventArgs e)
        {
            this.Result = FieldDialogResult.CommitAll;
            this.CommitAndCloseDialog();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            // The close goes through FormClosing, so an abort prompt can still keep the form open.
            this.DialogResult = DialogResult.Cancel;
            this.Close();
        }

        private void validationProvider_ValidationFailed(object sender, ValidationFailedEventArgs e)
        {
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// (Pre)selection of the selective fields
        /// </summary>
        /// <param name="values">values in the form [fieldname1];[fieldname2];...</param>
        public void SetPreselectedSelectives(string values)
        {
            // A null argument keeps the current list; "A;;B;" yields A and B, since empty parts
            // are dropped.
            if (values == null)
                return;

            preselectedSelectives = new List<string>();
            preselectedSelectives.AddRange(values.Split(new Char[] { ';' }, StringSplitOptions.RemoveEmptyEntries));
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Add System Fields to the Document
        /// </summary>
        private void AddSystemFields()
        {
            // Without a Document there are no system fields, and the tab stays empty.
            if (this.Document == null)
                return;

            List<IFieldControl> collSystemFields = new List<IFieldControl>();

            // Nine read-only text fields; dates and times use the current culture's short formats,
            // and the fulltext is fetched from the proxy at load time. Its IsFulltext flag also
            // stops its select list from opening.
            collSystemFields.AddRange(new List<IFieldControl>()
            { 
                this.GetSystemFieldControl(new DocuwareField() {
                    DisplayName = Properties.Resources.FieldDialog_SystemFields_DocumentId,
                    IsReadOnly = true,
                    PredefinedValue = this.Document.DocumentId.ToString()
                }),
                this.GetSystemFieldControl(new DocuwareField() {
                    DisplayName = Properties.Resources.FieldDialog_SystemFields_Pages,
                    IsReadOnly = true,
                    PredefinedValue = this.Document.PageCount.ToString()
                }),
                this.GetSystemFieldControl(new DocuwareField() {
                    DisplayName = Properties.Resources.FieldDialog_SystemFields_StorageDate,
                    IsReadOnly = true,
                    PredefinedValue = Document.StoreDate.ToShortDateString()
                }),
                this.GetSystemFieldControl(new DocuwareField() {
                    DisplayName = Properties.Resources.FieldDialog_SystemFields_StorageTime,
                    IsReadOnly = true,
                    PredefinedValue = Document.StoreDate.ToShortTimeString()
                }),
                this.GetSystemFieldControl(new DocuwareField() {
                    DisplayName = Properties.Resources.FieldDialog_SystemFields_StorageUser,
                    IsReadOnly = true,
                    PredefinedValue = this.Document.StoreUser
                }),
                this.GetSystemFieldControl(new DocuwareField() {
                    DisplayName = Properties.Resources.FieldDialog_SystemFields_ModificationDate,
                    IsReadOnly = true,
                    PredefinedValue = Document.ModificationDate.ToShortDateString()
                }),
                this.GetSystemFieldControl(new DocuwareField() {
                    DisplayName = Properties.Resources.FieldDialog_SystemFields_ModificationTime,
                    IsReadOnly = true,
                    PredefinedValue = Document.ModificationDate.ToShortTimeString()
                }),
                this.GetSystemFieldControl(new DocuwareField() {
                    DisplayName = Properties.Resources.FieldDialog_SystemFields_ModificationUser,
                    IsReadOnly = true,
                    PredefinedValue = this.Document.ModificationUser
                }),
                this.GetSystemFieldControl(new DocuwareField() {
                    DisplayName = Properties.Resources.FieldDialog_SystemFields_Fulltext,
                    IsReadOnly = true,
                    IsFulltext = true,
                    PredefinedValue = DmsProxy.GetDocumentFulltext(new Guid(FileCabinetId), Document)
                }),

            });

            // System fields are laid out like regular fields, but in their own container.
            this.AddControls(systemfieldsContainerControl, collSystemFields);
        }

        /// <summary>
        /// Add FieldControls to a container.
        /// </summary>
        private void AddControls(SplitContainerControl container, List<IFieldControl> fieldControls)
        {
            container.BeginInit();

            int totalHeight = 0;
            // The label column starts at the designer splitter position (101) and only grows to
            // fit the widest label, capped at 300 pixels.
            int minLabelWidth = container.SplitterPosition;

            using (Graphics g = this.CreateGraphics())
            {
                // calculate maximum label width and total height of fields
                foreach (IFieldControl fieldControl in fieldControls)
                {
                    // For example, two one-line fields and one multi-line field give 28 + 28 + 80
                    // = 136 pixels.
                    totalHeight += FIELD_HEIGHT * (fieldControl.DisplayMultiLine ? FIELD_MULTILINE_ROWS : 1) + FIELD_GAP;

                    var labelSize = g.MeasureString(fieldControl.FieldLabel, this.Font);
                    if (labelSize.Width > minLabelWidth)
                        minLabelWidth = (int)labelSize.Width;
                }

                // cap the label width to 300 pixels
                if (minLabelWidth > 300)
                    minLabelWidth = 300;
            }

            // Both Panel1 labels and Panel2 editors are positioned after this, so the split is
            // already known.
            container.SplitterPosition = minLabelWidth;

            container.Height = totalHeight;

            var top = 0;
            foreach (IFieldControl fieldControl in fieldControls) 
            {
                var fieldHeight = FIELD_HEIGHT * (fieldControl.DisplayMultiLine ? FIELD_MULTILINE_ROWS : 1);

                // This is subscribed once per call, so adding the same controls again would query
                // the proxy twice per drop-down.
                fieldControl.SelectListOpening += FieldControlOnSelectListOpening;
                // (pre)select selectives
                fieldControl.IsSelective = preselectedSelectives.Contains(fieldControl.FieldName);

                LabelControl fieldNameLabel = new LabelControl();
                // Labels are 10 pixels in and 4 pixels down, to line up with the editor text at
                // the same top.
                fieldNameLabel.Location = new System.Drawing.Point(10, top + 4);
                fieldNameLabel.Size = new System.Drawing.Size(container.Panel1.Width, fieldHeight);
                fieldNameLabel.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
                fieldNameLabel.Visible = true;
                fieldNameLabel.Appearance.TextOptions.VAlignment = VertAlignment.Center;
                fieldNameLabel.Text = fieldControl.FieldLabel;
                container.Panel1.Controls.Add(fieldNameLabel);

                // Every control passed in must derive from XtraUserControl; otherwise "as" yields
                // null and the next line throws.
                XtraUserControl control = fieldControl as XtraUserControl;
                control.Location = 
                    new System.Drawing.Point(0, top);
                control.Size = 
                    new System.Drawing.Size(container.Panel2.Width, fieldHeight);
                control.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
                control.Visible = true;
                container.Panel2.Controls.Add(control);

                // Advances exactly as totalHeight was summed, so the last field ends within the
                // container height.
                top += fieldHeight + FIELD_GAP;
            }

            container.EndInit();
        }


        /// <summary>
        /// Get a TextFieldControl with the content of a given system field
        /// </summary>
        private IFieldControl GetSystemFieldControl(DocuwareField field)
        {
            // System fields always get a one-line text control, whatever their flags.
            TextFieldControl systemFieldControl = new TextFieldControl();

            systemFieldControl.DmsField = field;
            systemFieldControl.FieldLabel = field.DisplayName;
            systemFieldControl.FieldName = field.DatabaseName;
            systemFieldControl.DmsProxy = this.DmsProxy;
            systemFieldControl.IsReadOnly = field.IsReadOnly;
            systemFieldControl.IsSearch = this.IsSearchDialog;
            systemFieldControl.IsSelective = this.PreselectedSelectives.Contains(field.DatabaseName);
            // The selective check box is always hidden for system fields.
            systemFieldControl.HideSelectiveIndicator = true;
            systemFieldControl.MaxInputLength = (field.FieldLength > 0) ? field.FieldLength : int.MaxValue;
            systemFieldControl.ValidationProvider = this.validationProvider;

            // set predefined field content
            if (!string.IsNullOrWhiteSpace(field.PredefinedValue))
                systemFieldControl.LeftValue = field.PredefinedValue;
            else if (PresetFieldContent != null && PresetFieldContent.Contains(systemFieldControl.FieldName))
                systemFieldControl.LeftValue = PresetFieldContent[systemFieldControl.FieldName].FieldValue;

            return systemFieldControl;
        }
            
        /// <summary>
        /// Prepare and commit the field content
        /// </summary>
        private void CollectCommitContent()
        {
            // A fresh collection is built on every commit, from the regular field controls only.
            collCommitedFieldContent = DmsProxy.NewMetadataList(FileCabinetGuid);

            foreach (IFieldControl fieldControl in fieldControls)
            {
                string value = fieldControl.FormattedValue;

                // A null formatted value is stored as an empty string so every field still gets an
                // entry.
                if (value != null)
                    collCommitedFieldContent.SetValue(fieldControl.FieldName, fieldControl.FormattedValue, true);
                else
                    collCommitedFieldContent.SetValue(fieldControl.FieldName, String.Empty, true); 
            }

            // Empty entries are removed in a search dialog, and in the editor whenever the
            // ignore-empty box is unchecked; they are kept only in the editor with the box
            // checked.
            if (this.IsSearchDialog || !this.DeleteEmptyFields) 
                // the search dialog doesn't need metadata fields without content, 
                // so delete them from the commited metadata collection
                this.collCommitedFieldContent.ClearEmptyEntries();
        }

        /// <summary>
        /// Commit field content and close the dialog. 
        /// Called from the Commit and CommitAll buttons
        /// </summary>
        private void CommitAndCloseDialog()
        {
            // Values are collected before closing, so CommitedFieldContent is ready when
            // ShowDialog returns.
            this.CollectCommitContent();

            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        /// <summary>
        /// Abort and close the dialog. Ask first, if the user really wants to abort.
        /// </summary>
        /// <returns>true, if the user really wants to abort and close the dialog</returns>
        private bool AbortAndCloseDialog() 
        {
            // The default is Abort; it stays Abort when no prompt is enabled, and also when the
            // prompt is cancelled.
            this.Result = FieldDialogResult.Abort;

            if (this.AbortAllPromptEnabled)
            {

                string message = Properties.Resources.FieldDialog_AbortAndCloseDialogMessage;
                DialogResult abortResult =
                    XtraMessageBox.Show(message, this.Text, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question);

                // Cancel in the prompt returns false, and FormClosing then cancels the close.
                if (abortResult == DialogResult.Cancel)
                    return false;

                // set the abort dialog result
                this.Result = (abortResult == DialogResult.Yes)
                    ? FieldDialogResult.AbortAll
                    : FieldDialogResult.AbortCurrent;
            }
            

            // set the dialog close result
            this.DialogResult = DialogResult.Cancel;
            

            return true;
        }

        private void FieldControlOnSelectListOpening(object sender, SelectListOpenEventArgs e)
        {

            // Each field's current text becomes the precondition; non-blank values have matching
            // surrounding quotes trimmed, and blank ones are passed as they are.
            var precondition = DmsProxy.NewMetadataList(FileCabinetGuid);
            foreach (IFieldControl fieldControl in fieldControls)
            {
                string value = fieldControl.LeftValue;
                if (!String.IsNullOrWhiteSpace(value))
                    value = value.TrimMatchingQuotes('"');

                precondition.SetValue(fieldControl.FieldName, value, false);
            }

            // The result goes back to the raising control, which replaces its list items with it.
            e.SelectListValues = DmsProxy.GetSelectList(this.FileCabinetId, this.DialogId, e.FieldName, precondition, e.IsSelective);
        }

        /// <summary>
        /// Clear input and precondition 
        /// </summary>
        private void ClearFields()
        {
            // Only regular fields are cleared; null becomes an empty string in the control, and
            // RightValue writes the same editor again.
            foreach (IFieldControl fieldControl in this.fieldControls)
            {
                fieldControl.LeftValue = null;
                fieldControl.RightValue = null;
            }
        }

        private void HideSplitter(SplitContainerControl splitContainer)
        {

        }
      #endregion

        private void checkIgnoreEmptyEntries_CheckedChanged(object sender, EventArgs e)
        {
            // Returns immediately for changes made by code or by this handler itself.
            if (_suppressEvents)
                return;
            
            _suppressEvents = true; 
            
            // Only checking the box asks for confirmation; unchecking is accepted silently.
            if (checkIgnoreEmptyEntries.Checked)
            {
                var answer = System.Windows.Forms.MessageBox.Show(
                    Properties.Resources.FieldDialog_IgnoreEmptyEntries,
                    "DELETE empty fields",
                    MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation);
                // Cancel unchecks the box again; the flag set above stops this change from
                // re-entering the handler.
                if (answer == DialogResult.Cancel)
                    checkIgnoreEmptyEntries.Checked = false;
            }

            _suppressEvents = false;
        }

        protected override void Dispose(bool disposing)
        {
            // components holds the validation provider, so it is disposed along with the form.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Creates the designer controls, applies their layout from the form's resources, and wires
        /// the button, check box, Load, Shown and FormClosing handlers; the split containers start
        /// with a 101-pixel label column, and the system fields tab starts hidden.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FieldDialog));
            this.fieldsContainerControl = new SplitContainerControl();
            this.systemfieldsContainerControl = new SplitContainerControl();
            this.dialogContainerControl = new SplitContainerControl();
            this.labelDialogHeader = new LabelControl();
            this.checkIgnoreEmptyEntries = new CheckEdit();
            this.tabControlFieldCategories = new XtraTabControl();
            this.pageFields = new XtraTabPage();
            this.pageSystemFields = new XtraTabPage();
            this.btnCommit = new SimpleButton();
            this.btnCancel = new SimpleButton();
            this.btnCommitAll = new SimpleButton();
            this.validationProvider = new DXValidationProvider(this.components);
            this.btnReset = new SimpleButton();
            ((System.ComponentModel.ISupportInitialize)(this.fieldsContainerControl)).BeginInit();
            this.fieldsContainerControl.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.systemfieldsContainerControl)).BeginInit();
            this.systemfieldsContainerControl.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dialogContainerControl)).BeginInit();
            this.dialogContainerControl.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.checkIgnoreEmptyEntries.Properties)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.tabControlFieldCategories)).BeginInit();
            this.tabControlFieldCategories.SuspendLayout();
            this.pageFields.SuspendLayout();
            this.pageSystemFields.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.validationProvider)).BeginInit();
            this.SuspendLayout();
            // 
            // fieldsContainerControl
            // 
            resources.ApplyResources(this.fieldsContainerControl, "fieldsContainerControl");
            this.fieldsContainerControl.Name = "fieldsContainerControl";
            resources.ApplyResources(this.fieldsContainerControl.Panel1, "fieldsContainerControl.Panel1");
            resources.ApplyResources(this.fieldsContainerControl.Panel2, "fieldsContainerControl.Panel2");
            this.fieldsContainerControl.SplitterPosition = 101;
            // 
            // systemfieldsContainerControl
            // 
            resources.ApplyResources(this.systemfieldsContainerControl, "systemfieldsContainerControl");
            this.systemfieldsContainerControl.Name = "systemfieldsContainerControl";
            resources.ApplyResources(this.systemfieldsContainerControl.Panel1, "systemfieldsContainerControl.Panel1");
            resources.ApplyResources(this.systemfieldsContainerControl.Panel2, "systemfieldsContainerControl.Panel2");
            this.systemfieldsContainerControl.SplitterPosition = 101;
            // 
            // dialogContainerControl
            // 
            resources.ApplyResources(this.dialogContainerControl, "dialogContainerControl");
            this.dialogContainerControl.CollapsePanel = SplitCollapsePanel.Panel1;
            this.dialogContainerControl.Horizontal = false;
            this.dialogContainerControl.IsSplitterFixed = true;
            this.dialogContainerControl.Name = "dialogContainerControl";
            this.dialogContainerControl.Panel1.Controls.Add(this.labelDialogHeader);
            this.dialogContainerControl.Panel1.Controls.Add(this.checkIgnoreEmptyEntries);
            resources.ApplyResources(this.dialogContainerControl.Panel1, "dialogContainerControl.Panel1");
            this.dialogContainerControl.Panel2.Controls.Add(this.tabControlFieldCategories);
            resources.ApplyResources(this.dialogContainerControl.Panel2, "dialogContainerControl.Panel2");
            this.dialogContainerControl.SplitterPosition = 35;
            // 
            // labelDialogHeader
            // 
            this.labelDialogHeader.AllowHtmlString = true;
            resources.ApplyResources(this.labelDialogHeader, "labelDialogHeader");
            this.labelDialogHeader.Name = "labelDialogHeader";
            // 
            // checkIgnoreEmptyEntries
            // 
            resources.ApplyResources(this.checkIgnoreEmptyEntries, "checkIgnoreEmptyEntries");
            this.checkIgnoreEmptyEntries.Name = "checkIgnoreEmptyEntries";
            this.checkIgnoreEmptyEntries.Properties.Caption = resources.GetString("checkIgnoreEmptyEntries.Properties.Caption");
            this.checkIgnoreEmptyEntries.CheckedChanged += new System.EventHandler(this.checkIgnoreEmptyEntries_CheckedChanged);
            // 
            // tabControlFieldCategories
            // 
            resources.ApplyResources(this.tabControlFieldCategories, "tabControlFieldCategories");
            this.tabControlFieldCategories.Name = "tabControlFieldCategories";
            this.tabControlFieldCategories.SelectedTabPage = this.pageFields;
            this.tabControlFieldCategories.TabPages.AddRange(new XtraTabPage[] {
            this.pageFields,
            this.pageSystemFields});
            // 
            // pageFields
            // 
            resources.ApplyResources(this.pageFields, "pageFields");
            this.pageFields.Controls.Add(this.fieldsContainerControl);
            this.pageFields.Name = "pageFields";
            // 
            // pageSystemFields
            // 
            this.pageSystemFields.Controls.Add(this.systemfieldsContainerControl);
            this.pageSystemFields.Name = "pageSystemFields";
            this.pageSystemFields.PageVisible = false;
            resources.ApplyResources(this.pageSystemFields, "pageSystemFields");
            // 
            // btnCommit
            // 
            resources.ApplyResources(this.btnCommit, "btnCommit");
            this.btnCommit.Name = "btnCommit";
            this.btnCommit.Click += new System.EventHandler(this.btnCommit_Click);
            // 
            // btnCancel
            // 
            resources.ApplyResources(this.btnCancel, "btnCancel");
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnCommitAll
            // 
            resources.ApplyResources(this.btnCommitAll, "btnCommitAll");
            this.btnCommitAll.Name = "btnCommitAll";
            this.btnCommitAll.Click += new System.EventHandler(this.btnCommitAll_Click);
            // 
            // validationProvider
            // 
            this.validationProvider.ValidationMode = ValidationMode.Auto;
            this.validationProvider.ValidationFailed += new ValidationFailedEventHandler(this.validationProvider_ValidationFailed);
            // 
            // btnReset
            // 
            resources.ApplyResources(this.btnReset, "btnReset");
            this.btnReset.Name = "btnReset";
            this.btnReset.Click += new System.EventHandler(this.btnReset_Click);
            // 
            // FieldDialog
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.btnReset);
            this.Controls.Add(this.dialogContainerControl);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnCommitAll);
            this.Controls.Add(this.btnCommit);
            this.MaximizeBox = false;
            this.Name = "FieldDialog";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.FieldDialog_FormClosing);
            this.Load += new System.EventHandler(this.FieldDialog_Load);
            this.Shown += new System.EventHandler(this.FieldDialog_Shown);
            ((System.ComponentModel.ISupportInitialize)(this.fieldsContainerControl)).EndInit();
            this.fieldsContainerControl.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.systemfieldsContainerControl)).EndInit();
            this.systemfieldsContainerControl.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.dialogContainerControl)).EndInit();
            this.dialogContainerControl.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.checkIgnoreEmptyEntries.Properties)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.tabControlFieldCategories)).EndInit();
            this.tabControlFieldCategories.ResumeLayout(false);
            this.pageFields.ResumeLayout(false);
            this.pageSystemFields.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.validationProvider)).EndInit();
            this.ResumeLayout(false);
        }
    }
}
