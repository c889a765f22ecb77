/*
 * Optionally widens the drop-down list to fit its longest entry when it opens.
 */
using System;
using System.Linq;
using System.Windows.Forms;

namespace Telmevio.Controls
{
    /// <summary>A combo box whose drop-down can grow to its widest entry.</summary>
    public class ComboBoxTree : ComboBox
    {
        public bool AutoResizeDropDown { get; set; }

        protected override void OnDropDown(EventArgs e)
        {
            // Never narrower than the box itself; the scroll bar width is added in case the list
            // scrolls.
            if (AutoResizeDropDown && Items.Count > 0)
                DropDownWidth = Math.Max(Width, Items.Cast<object>().Max(i => TextRenderer.MeasureText(GetItemText(i), Font).Width) + SystemInformation.VerticalScrollBarWidth);
            base.OnDropDown(e);
        }
    }
}
