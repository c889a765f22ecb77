using System.Windows.Forms;

namespace Telmevio.Controls
{
    /// <summary>The combo box the tool strip hosts.</summary>
    public class PlaceholderComboBox : ComboBox
    {
    }
}
