/*
 * Builds the shared editor row for one index field: a value editor on the left and a
 * right-anchored "selective" check box, sized to one row, or to three rows for multi-line editors.
 * The constructor places the editor and attaches the select-list hook. GenerateUi then runs on
 * every resize to keep the editor's width and the check box position in step with the control's
 * width. When an MRU list drops down, OpenSelectList raises SelectListOpening so the owning dialog
 * can supply values. It then replaces the list items while keeping the typed text.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.DXErrorProvider;

namespace Telmevio.Docuware.Controls
{
    /// <summary>
    /// What the text and date field editors share: the value editor, the select list it opens
    /// through SelectListOpening, and the "selective" check box at the right.
    /// </summary>
    public abstract class FieldControl : XtraUserControl, IFieldControl
    {
        /// <summary>
        /// One row is 26 pixels, so a multi-line field is 78 pixels tall and its editor 72 (78
        /// minus 6).
        /// </summary>
        private const int RowHeight = 26;
        /// <summary>
        /// Top|Right anchoring keeps the check box at the right edge when the row is widened;
        /// GenerateUi also repositions it explicitly.
        /// </summary>
        private readonly CheckEdit _selective = new CheckEdit { Size = new Size(20, 19), Anchor = AnchorStyles.Top | AnchorStyles.Right };
        private bool _isReadOnly;

        protected FieldControl(Control editor, bool multiLine)
        {
            // Editor is assigned before Height because setting Height can raise OnSizeChanged,
            // which calls GenerateUi and reads Editor.
            Editor = editor;
            DisplayMultiLine = multiLine;
            Height = multiLine ? 3 * RowHeight : RowHeight;
            editor.Location = new Point(3, 3);
            if (multiLine)
                editor.Height = Height - 6;
            Controls.Add(editor);
            Controls.Add(_selective);
            // Only an MRUEdit editor gets the drop-down hook, so a multi-line editor never offers
            // a select list.
            if (editor is MRUEdit list)
                list.DropDown += (sender, e) => OpenSelectList(list);
            GenerateUi();
        }

        protected Control Editor { get; }

        public event EventHandler<SelectListOpenEventArgs> SelectListOpening;

        public DocuwareProxyBase DmsProxy { get; set; }
        public DocuwareField DmsField { get; set; }
        public bool IsSearch { get; set; }
        public bool IsSelective { get => _selective.Checked; set => _selective.Checked = value; }
        public bool HideSelectiveIndicator { get => !_selective.Visible; set => _selective.Visible = !value; }
        public string FieldLabel { get; set; }
        public string FieldName { get; set; }
        public bool DisplayMultiLine { get; }
        public DXValidationProvider ValidationProvider { get; set; }

        public bool IsReadOnly
        {
            get => _isReadOnly;
            set
            {
                // A TextBox stays enabled and only becomes read-only; any other editor is disabled
                // instead.
                _isReadOnly = value;
                if (Editor is TextBox text)
                    text.ReadOnly = value;
                else
                    Editor.Enabled = !value;
            }
        }

        public string LeftValue
        {
            get => Editor.Text;
            // Null is stored as an empty string, so reading LeftValue after ClearFields-style
            // resets yields "" rather than null.
            set => Editor.Text = value ?? string.Empty;
        }

        /// <summary>The one editor holds the value; there is no second one for a range.</summary>
        public string RightValue
        {
            get => LeftValue;
            set => LeftValue = value;
        }

        /// <summary>
        /// Subclasses may override this to format the raw text for committing; here the raw editor
        /// text is returned.
        /// </summary>
        public virtual string FormattedValue => LeftValue;

        public int MaxInputLength
        {
            get => Editor is TextBox text ? text.MaxLength : ((ComboBox)Editor).MaxLength;
            set
            {
                // Requests above 32767 are capped, so int.MaxValue (meaning "no limit") becomes
                // 32767.
                int length = Math.Min(value, 32767);
                if (Editor is TextBox text)
                    text.MaxLength = length;
                else
                    ((ComboBox)Editor).MaxLength = length;
            }
        }

        public void GenerateUi()
        {
            // No label is reserved, so the input gets the width minus the check box and the
            // 6-pixel gap: at Width 300 it is 300 - 20 - 6 = 274, with the check box at x = 277.
            FieldControlHelper.GetControlAlignments(Width - _selective.Width, false, 0, out int labelWidth, out int inputWidth);
            Editor.Width = inputWidth;
            _selective.Location = new Point(Width - _selective.Width - 3, 3);
        }

        protected override void OnSizeChanged(EventArgs e)
        {
            base.OnSizeChanged(e);
            GenerateUi();
        }

        /// <summary>Asks the dialog for the field's values and offers them in the list.</summary>
        private void OpenSelectList(MRUEdit list)
        {
            // Without a subscriber, or for a fulltext field, the list keeps its current items.
            if (SelectListOpening == null || (DmsField != null && DmsField.IsFulltext))
                return;
            var args = new SelectListOpenEventArgs { Control = list, FieldName = FieldName, FieldValue = list.Text, IsSelective = IsSelective };
            SelectListOpening(this, args);
            // The typed text is saved before the items are cleared and refilled, and written back
            // afterwards.
            string text = list.Text;
            list.Properties.Items.Clear();
            if (args.SelectListValues != null)
                list.Properties.Items.AddRange(args.SelectListValues.Where(v => !string.IsNullOrEmpty(v)));
            list.Text = text;
        }
    }
}
