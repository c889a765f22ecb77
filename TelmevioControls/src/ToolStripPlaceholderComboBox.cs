/*
 * Hosts a PlaceholderComboBox as a tool strip item, offered by the designer only on ToolStrip,
 * starting 180 pixels wide.
 */
using System.Windows.Forms;

namespace Telmevio.Controls
{
    [System.Windows.Forms.Design.ToolStripItemDesignerAvailability(System.Windows.Forms.Design.ToolStripItemDesignerAvailability.ToolStrip)]
    public class ToolStripPlaceholderComboBox : ToolStripControlHost
    {
        public ToolStripPlaceholderComboBox() : base(new PlaceholderComboBox())
        {
            PlaceholderComboBox.Width = 180;
        }

        public PlaceholderComboBox PlaceholderComboBox
        {
            // The as cast gives null instead of throwing if the hosted control is not a
            // PlaceholderComboBox.
            get { return Control as PlaceholderComboBox; }
        }
    }
}
