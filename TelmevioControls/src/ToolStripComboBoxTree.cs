/*
 * Hosts a ComboBoxTree inside a tool strip, sized 180 pixels wide with drop-down auto-resize. The
 * Obsolete attribute's error flag makes any use of this class a compile error.
 */
using System.Windows.Forms;

namespace Telmevio.Controls
{
    [System.Obsolete("Use ToolStripPlaceholderComboBox instead.", true)]
    [System.Windows.Forms.Design.ToolStripItemDesignerAvailability(System.Windows.Forms.Design.ToolStripItemDesignerAvailability.ToolStrip)]
    public class ToolStripComboBoxTree : ToolStripControlHost
    {
        public ToolStripComboBoxTree() : base(new ComboBoxTree())
        {
            ComboBoxTree.Width = 180;
            ComboBoxTree.AutoResizeDropDown = true;
        }

        public ComboBoxTree ComboBoxTree
        {
            get { return Control as ComboBoxTree; }
        }
    }
}
