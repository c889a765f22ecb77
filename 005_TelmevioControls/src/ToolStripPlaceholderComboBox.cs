using System.Windows.Forms;

namespace Telmevio.Controls
{
    [System.Windows.Forms.Design.ToolStripItemDesignerAvailability(System.Windows.Forms.Design.ToolStripItemDesignerAvailability.ToolStrip)]
    public class ToolStripPlaceholderComboBox : ToolStripControlHost
    {
        public ToolStripPlaceholderComboBox() : base(new PlaceholderComboBox())
        {
            ComboBoxTree.Width = 180;
        }

        /// <summary>
        /// Keeps the name ComboBoxTree, but the constructor hosts a PlaceholderComboBox, so this
        /// cast succeeds.
        /// </summary>
        public PlaceholderComboBox ComboBoxTree
        {
            get { return Control as PlaceholderComboBox; }
        }
    }
}
