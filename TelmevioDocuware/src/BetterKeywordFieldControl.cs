/*
 * A field editor for entering several keyword values as tokens in one text box, with a checkbox on
 * the right that marks the field as selective. Values split on ';' or ',', and both LeftValue and
 * RightValue read and write the token editor's text. Key handling turns a comma or keypad decimal
 * key into the same commit that Enter performs. Resizing recomputes the editor width from the
 * space left beside the checkbox. When the popup handler runs, subscribers to SelectListOpening
 * receive the current text and selective flag, and any values they return fill the popup list.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using Telmevio.Docuware.Controls;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Repository;

namespace Telmevio.Docuware
{
    public partial class BetterKeywordFieldControl : XtraUserControl, IFieldControl
    {
        /// <summary>
        /// Control events that can show the SelectList
        /// </summary>
        public event EventHandler<SelectListOpenEventArgs> SelectListOpening;

        /// <summary>
        /// DmsField must be set before a select list can open, because OnSelectListOpen reads its
        /// IsFulltext directly.
        /// </summary>
        public DocuwareProxyBase DmsProxy { get; set; }
        public DocuwareField DmsField { get; set; }

        /// <summary>
        /// Set while OnSelectListOpen runs, so a popup opened from inside it does not start another
        /// round of SelectListOpening.
        /// </summary>
        bool _suppressEvents = false;

        public bool IsSearch
        {
            get { return _isSearch; }
            set
            {
                _isSearch = value;
                GenerateUi();
            }
        }

        /// <summary>
        /// The selective state lives only in the checkbox and is passed on to select list
        /// subscribers.
        /// </summary>
        public bool IsSelective
        {
            get => checkIsSelective.Checked;
            set => checkIsSelective.Checked = value;
        }

        public bool HideSelectiveIndicator
        {
            get => !checkIsSelective.Visible;
            set => checkIsSelective.Visible = !value;
        }
        private bool _isReadOnly;
        private string _leftValue;
        private bool _isSearch;

        public bool IsReadOnly
        {
            get => _isReadOnly;
            set
            {
                _isReadOnly = value;
                editLeftValue.Properties.ReadOnly = _isReadOnly;
            }
        }

        public bool IsMandatory { get; set; }
        public string FieldLabel { get; set; }
        public string FieldName { get; set; }

        /// <summary>
        /// The getter returns the editor's displayed text, not _leftValue; the setter assigns
        /// EditValue, which the editor splits into tokens on the designer's ';' separator.
        /// </summary>
        public string LeftValue
        {
            get => editLeftValue.EditText;
            set
            {
                _leftValue = value;
                editLeftValue.EditValue = _leftValue;
            }
        }

        /// <summary>
        /// The control holds a single value, so RightValue mirrors LeftValue in both directions.
        /// </summary>
        public string RightValue
        {
            get { return LeftValue; }
            set { LeftValue = value; }
        }

        public string FormattedValue => GetFormattedValue();

        /// <summary>
        /// Stored and returned as is; defaults to int.MaxValue.
        /// </summary>
        private int _maxInputLength = int.MaxValue;
        public int MaxInputLength
        {
            get { return _maxInputLength; }
            set { _maxInputLength = value; }
        }

        public bool DisplayMultiLine { get; private set; }
        public DevExpress.XtraEditors.DXErrorProvider.DXValidationProvider ValidationProvider { get; set; }

        public BetterKeywordFieldControl()
        {
            InitializeComponent();

            RegisterEventHandler();
        }

        /// <summary>
        /// Lays out the editor in the width left after the checkbox: at the designer size of 427
        /// with a 20-wide checkbox, the helper gets 407. Only the input width is used.
        /// </summary>
        public void GenerateUi()
        {
            // align the controls
            FieldControlHelper.GetControlAlignments(Width - checkIsSelective.Width, false, 0, out int lWidth, out int iWidth);

            // set the width of the 'real control'
            editLeftValue.Width = iWidth;
        }

        private bool _ignoreKeyPressCheck = false;

        [Localizable(false)]
        private void InputKeyDown(object sender, KeyEventArgs e)
        {
            TokenEdit tokenEdit = (TokenEdit)sender;
            // Enter is swallowed and Validate commits the typed text as a token.
            if (e.KeyData == Keys.Return)
            {
                e.SuppressKeyPress = true;
                e.Handled = true;
                tokenEdit.Validate();
                return;
            }

            // The separator key is suppressed and SendKeys posts "~", which is an Enter keystroke.
            // It comes back through this handler into the Return branch above, so typing a comma
            // commits the token just as Enter does.
            if (e.KeyData == Keys.Oemcomma || e.KeyData == Keys.Decimal)
            {
                e.SuppressKeyPress = true;
                e.Handled = true;
                SendKeys.Send("~");
                return;
            }
        }

        private void InputKeyPress(object sender, KeyPressEventArgs e)
        {
            // During using the hand scanner, the insertion of values with separators is very buggy.
            // Hand scanners convert the separators to a "Keydown" through the so called "MultiKey-pressings", 
            // and the event is not executed as we want it to be.
        }

        private void InputGotFocus(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Opens the select list instead of the default popup content, guarded by _suppressEvents
        /// against re-entry.
        /// </summary>
        private void InputPopup(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (_suppressEvents)
                return;

            _suppressEvents = true;
            OnSelectListOpen((PopupBaseEdit)sender);
            _suppressEvents = false;
        }

        /// <summary>
        /// Accepts every token, so values not found in any select list are kept.
        /// </summary>
        private void InputValidateToken(object sender, TokenEditValidateTokenEventArgs e)
        {
            e.IsValid = true;
            return;
        }

        private void RegisterEventHandler()
        {
            editLeftValue.KeyDown += InputKeyDown;
            editLeftValue.KeyPress += InputKeyPress;
            editLeftValue.GotFocus += InputGotFocus;
            editLeftValue.ValidateToken += InputValidateToken;
        }

        /// <summary>
        /// Returns without change when nobody subscribes or the field is full-text. Otherwise
        /// subscribers fill SelectListValues; the list is cleared first and the popup is shown only
        /// when at least one value came back.
        /// </summary>
        private void OnSelectListOpen(PopupBaseEdit control)
        {
            if (SelectListOpening == null)
                return;

            if (DmsField.IsFulltext)
                return;
            
            SelectListOpenEventArgs args = new SelectListOpenEventArgs
            {
                Control = control,
                FieldValue = control.Text,
                IsSelective = IsSelective
            };

            SelectListOpening(this, args);

            ((MRUEdit)control).Properties.Items.Clear();
            if (args.SelectListValues != null && args.SelectListValues.Count > 0)
            {
                ((MRUEdit)control).Properties.Items.AddRange(args.SelectListValues);
                control.ShowPopup();
            }

            if (IsSelective && args.SelectListValues != null && args.SelectListValues.Count == 0)
                ((MRUEdit)control).Properties.Items.Clear();
        }

        /// <summary>
        /// Returns LeftValue unchanged in both search and edit mode.
        /// </summary>
        private string GetFormattedValue()
        {
            string value = LeftValue;

            if (IsSearch)
            {
            }

            return value;
        }

        /// <summary>
        /// Keeps the editor width in step with the control's new width.
        /// </summary>
        protected override void OnSizeChanged(System.EventArgs e)
        {
            base.OnSizeChanged(e);

            GenerateUi();
        }
    }
}
