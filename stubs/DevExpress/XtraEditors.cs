// Stand-in for the DevExpress WinForms editors (DevExpress.XtraEditors and its Controls and
// Repository namespaces): each editor derives from the nearest System.Windows.Forms control, and
// its Properties object passes the settings on to that control.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using DevExpress.Utils;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraEditors.Controls
{
    public class ChangingEventArgs : CancelEventArgs
    {
        public ChangingEventArgs(object newValue)
        {
            NewValue = newValue;
        }

        public object NewValue { get; set; }
    }

    public delegate void ChangingEventHandler(object sender, ChangingEventArgs e);

    public class EditorButton
    {
    }
}

namespace DevExpress.XtraEditors.Repository
{
    /// <summary>The settings of an editor.</summary>
    public class RepositoryItem : ISupportInitialize
    {
        public void BeginInit() { }
        public void EndInit() { }
    }

    public class RepositoryItemTextEdit : RepositoryItem
    {
        private readonly TextBox _owner;

        public RepositoryItemTextEdit(TextBox owner)
        {
            _owner = owner;
            Appearance.TextOptions.Changed = () => _owner.TextAlign = Appearance.TextOptions.HAlignment == HorzAlignment.Center ? HorizontalAlignment.Center
                : Appearance.TextOptions.HAlignment == HorzAlignment.Far ? HorizontalAlignment.Right : HorizontalAlignment.Left;
        }

        public bool ReadOnly { get => _owner.ReadOnly; set => _owner.ReadOnly = value; }
        public AppearanceObject Appearance { get; } = new AppearanceObject();
    }

    public class RepositoryItemCheckEdit : RepositoryItem
    {
        private readonly CheckBox _owner;

        public RepositoryItemCheckEdit(CheckBox owner)
        {
            _owner = owner;
        }

        public string Caption { get => _owner.Text; set => _owner.Text = value; }
    }

    public class MaskProperties
    {
        public string EditMask { get; set; }
    }

    public class RepositoryItemSpinEdit : RepositoryItem
    {
        private readonly NumericUpDown _owner;

        public RepositoryItemSpinEdit(NumericUpDown owner)
        {
            _owner = owner;
        }

        /// <summary>
        /// AllowNullInput, Buttons and Mask are kept but never read, so null input is not offered,
        /// no buttons are added and the mask does not filter what is typed, unlike the DevExpress
        /// spin edit.
        /// </summary>
        public DefaultBoolean AllowNullInput { get; set; }
        public List<EditorButton> Buttons { get; } = new List<EditorButton>();
        /// <summary>
        /// True fixes two decimal places in this stub, whereas the DevExpress spin edit takes
        /// fractional values without a fixed number of places.
        /// </summary>
        public bool IsFloatValue { get => _owner.DecimalPlaces > 0; set => _owner.DecimalPlaces = value ? 2 : 0; }
        public MaskProperties Mask { get; } = new MaskProperties();
    }

    public class RepositoryItemTokenEdit : RepositoryItem
    {
        private readonly TextBox _owner;

        public RepositoryItemTokenEdit(TextBox owner)
        {
            _owner = owner;
        }

        public bool ReadOnly { get => _owner.ReadOnly; set => _owner.ReadOnly = value; }
        /// <summary>
        /// These token settings are only stored: the box edits plain text and none of them changes
        /// its behaviour.
        /// </summary>
        public TokenEditMode EditMode { get; set; }
        public int EditValueChangedDelay { get; set; }
        public char EditValueSeparatorChar { get; set; } = ',';
        public int MaxExpandLines { get; set; }
        public List<string> Separators { get; } = new List<string>();
        public TokenEditGlyphLocation TokenGlyphLocation { get; set; }
    }

    public class RepositoryItemMRUEdit : RepositoryItem
    {
        public RepositoryItemMRUEdit(ComboBox owner)
        {
            Items = new MRUEditItemCollection(owner);
        }

        public MRUEditItemCollection Items { get; }
    }

    public class MRUEditItemCollection
    {
        private readonly ComboBox _owner;

        internal MRUEditItemCollection(ComboBox owner)
        {
            _owner = owner;
        }

        public void Clear()
        {
            _owner.Items.Clear();
        }

        public void AddRange(IEnumerable<string> items)
        {
            _owner.Items.AddRange(items.Cast<object>().ToArray());
        }
    }
}

namespace DevExpress.XtraEditors
{
    public class XtraForm : Form
    {
    }

    public class XtraUserControl : UserControl
    {
    }

    public static class XtraMessageBox
    {
        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon)
        {
            return MessageBox.Show(text, caption, buttons, icon);
        }
    }

    /// <summary>A button; an empty image collection shows no image.</summary>
    public class SimpleButton : Button
    {
        private ImageCollection _imageList;

        public new ImageCollection ImageList
        {
            get => _imageList;
            set
            {
                _imageList = value;
                base.ImageList = value != null && value.Images.Count > 0 ? value.List : null;
            }
        }
    }

    /// <summary>A label; with AllowHtmlString, bold tags make the text bold and are left out.</summary>
    public class LabelControl : Label
    {
        public LabelControl()
        {
            // Only VAlignment reaches the label, and HAlignment is ignored, unlike DevExpress,
            // which applies both.
            Appearance.TextOptions.Changed = () => TextAlign = Appearance.TextOptions.VAlignment == VertAlignment.Center ? ContentAlignment.MiddleLeft : ContentAlignment.TopLeft;
        }

        public bool AllowHtmlString { get; set; }
        public AppearanceObject Appearance { get; } = new AppearanceObject();

        public override string Text
        {
            get => base.Text;
            set
            {
                // Unlike DevExpress HTML formatting, which formats each tagged span, any bold tag
                // here bolds the whole label and every tag is dropped from the text.
                if (AllowHtmlString && value != null)
                {
                    if (value.IndexOf("<b>", StringComparison.OrdinalIgnoreCase) >= 0)
                        Font = new Font(Font, FontStyle.Bold);
                    value = Regex.Replace(value, "<[^>]*>", string.Empty);
                }
                base.Text = value;
            }
        }
    }

    public class CheckEdit : CheckBox
    {
        public CheckEdit()
        {
            Properties = new RepositoryItemCheckEdit(this);
        }

        public RepositoryItemCheckEdit Properties { get; }
    }

    public class GroupControl : GroupBox, ISupportInitialize
    {
        public void BeginInit() { }
        public void EndInit() { }

        /// <summary>Lays out the docked content once the group exists, which the designer code leaves pending.</summary>
        protected override void OnCreateControl()
        {
            base.OnCreateControl();
            PerformLayout();
        }
    }

    /// <summary>A text box whose changes can be refused by EditValueChanging.</summary>
    public class TextEdit : TextBox
    {
        private string _accepted = string.Empty;
        private bool _reverting;

        public TextEdit()
        {
            Properties = new RepositoryItemTextEdit(this);
        }

        public RepositoryItemTextEdit Properties { get; }

        public object EditValue
        {
            get => Text;
            set => Text = value?.ToString() ?? string.Empty;
        }

        public event ChangingEventHandler EditValueChanging;
        public event EventHandler EditValueChanged;

        /// <summary>
        /// DevExpress raises EditValueChanging before the value changes, but here the text has
        /// already changed, so a cancel writes back the last accepted text, and neither TextChanged
        /// nor EditValueChanged is raised for the refused edit or for the revert.
        /// </summary>
        protected override void OnTextChanged(EventArgs e)
        {
            if (_reverting)
                return;
            var args = new ChangingEventArgs(Text);
            EditValueChanging?.Invoke(this, args);
            if (args.Cancel)
            {
                _reverting = true;
                Text = _accepted;
                _reverting = false;
                return;
            }
            _accepted = Text;
            base.OnTextChanged(e);
            EditValueChanged?.Invoke(this, e);
        }
    }

    public class MemoEdit : TextEdit
    {
        public MemoEdit()
        {
            Multiline = true;
            ScrollBars = ScrollBars.Vertical;
        }
    }

    /// <summary>A number box without limits whose changes can be refused by EditValueChanging.</summary>
    public class SpinEdit : NumericUpDown
    {
        private decimal _accepted;
        private bool _reverting;

        public SpinEdit()
        {
            Minimum = decimal.MinValue;
            Maximum = decimal.MaxValue;
            Properties = new RepositoryItemSpinEdit(this);
        }

        public RepositoryItemSpinEdit Properties { get; }

        public object EditValue
        {
            get => Value;
            set => Value = Convert.ToDecimal(value ?? 0m);
        }

        public event ChangingEventHandler EditValueChanging;
        public event EventHandler EditValueChanged;

        /// <summary>
        /// As in TextEdit, the check runs after the change, and a cancel restores the last accepted
        /// value.
        /// </summary>
        protected override void OnValueChanged(EventArgs e)
        {
            if (_reverting)
                return;
            var args = new ChangingEventArgs(Value);
            EditValueChanging?.Invoke(this, args);
            if (args.Cancel)
            {
                _reverting = true;
                Value = _accepted;
                _reverting = false;
                return;
            }
            _accepted = Value;
            base.OnValueChanged(e);
            EditValueChanged?.Invoke(this, e);
        }
    }

    public enum TokenEditMode { Default, TokenList, Manual }

    public enum TokenEditGlyphLocation { Left, Right }

    public class TokenEditValidateTokenEventArgs : EventArgs
    {
        public TokenEditValidateTokenEventArgs(string description)
        {
            Description = description;
        }

        public string Description { get; }
        public bool IsValid { get; set; }
    }

    public delegate void TokenEditValidateTokenEventHandler(object sender, TokenEditValidateTokenEventArgs e);

    /// <summary>A list of tokens typed as text, split at the separators.</summary>
    public class TokenEdit : TextBox
    {
        public TokenEdit()
        {
            Properties = new RepositoryItemTokenEdit(this);
        }

        public RepositoryItemTokenEdit Properties { get; }

        public event TokenEditValidateTokenEventHandler ValidateToken;

        public object EditValue
        {
            get => EditText;
            set => Text = value?.ToString() ?? string.Empty;
        }

        /// <summary>The tokens, joined by the separator char.</summary>
        public string EditText => string.Join(Properties.EditValueSeparatorChar.ToString(), Tokens());

        /// <summary>Keeps the tokens that ValidateToken accepts (all, without a handler).</summary>
        public bool Validate()
        {
            var valid = Tokens().Where(t =>
            {
                var args = new TokenEditValidateTokenEventArgs(t) { IsValid = true };
                ValidateToken?.Invoke(this, args);
                return args.IsValid;
            }).ToList();
            Text = string.Join(Properties.EditValueSeparatorChar.ToString(), valid);
            SelectionStart = Text.Length;
            return true;
        }

        private IEnumerable<string> Tokens()
        {
            var separators = Properties.Separators.Concat(new[] { Properties.EditValueSeparatorChar.ToString() }).ToArray();
            return Text.Split(separators, StringSplitOptions.RemoveEmptyEntries).Select(t => t.Trim()).Where(t => t != "");
        }
    }

    public class PopupBaseEdit : ComboBox
    {
        public void ShowPopup()
        {
            DroppedDown = true;
        }
    }

    public class MRUEdit : PopupBaseEdit
    {
        /// <summary>
        /// Typed entries are never added to the list here, whereas the DevExpress MRU edit adds new
        /// entries to its list of recent items.
        /// </summary>
        public MRUEdit()
        {
            Properties = new RepositoryItemMRUEdit(this);
        }

        public RepositoryItemMRUEdit Properties { get; }
    }

    public enum SplitCollapsePanel { None, Panel1, Panel2 }

    public class SplitContainerControl : SplitContainer
    {
        public SplitCollapsePanel CollapsePanel { get; set; }

        /// <summary>True: the panels side by side.</summary>
        public bool Horizontal
        {
            get => Orientation == Orientation.Vertical;
            set => Orientation = value ? Orientation.Vertical : Orientation.Horizontal;
        }

        public int SplitterPosition
        {
            get => SplitterDistance;
            set
            {
                try
                {
                    SplitterDistance = value;
                }
                catch (ArgumentException)
                {
                }
            }
        }

        public bool Collapsed
        {
            get => CollapsePanel == SplitCollapsePanel.Panel2 ? Panel2Collapsed : Panel1Collapsed;
            set
            {
                if (CollapsePanel == SplitCollapsePanel.Panel2)
                    Panel2Collapsed = value;
                else if (CollapsePanel == SplitCollapsePanel.Panel1)
                    Panel1Collapsed = value;
            }
        }
    }
}
