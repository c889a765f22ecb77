using System.Windows.Forms;
using DevExpress.XtraEditors;

namespace Telmevio.Docuware.Controls
{
    /// <summary>The editor of a text field: one line with a select list, numbers only, or several lines.</summary>
    public class TextFieldControl : FieldControl
    {
        public enum Appearance
        {
            Default,
            Numeric,
            MultiLine
        }

        public TextFieldControl() : this(Appearance.Default)
        {
        }

        public TextFieldControl(Appearance appearance)
            : base(appearance == Appearance.MultiLine ? (Control)new MemoEdit() : new MRUEdit { DropDownStyle = ComboBoxStyle.DropDown }, appearance == Appearance.MultiLine)
        {
            // A number field takes digits only when editing; a search may also hold operators.
            if (appearance == Appearance.Numeric)
                Editor.KeyPress += (sender, e) => e.Handled = !IsSearch && !char.IsControl(e.KeyChar) && !char.IsDigit(e.KeyChar) && e.KeyChar != '-';
        }
    }
}
