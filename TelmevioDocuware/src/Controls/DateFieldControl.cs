using System;
using System.Globalization;
using System.Windows.Forms;
using DevExpress.XtraEditors;

namespace Telmevio.Docuware.Controls
{
    /// <summary>The editor of a date field; a date it can read is handed on as yyyy-MM-dd (with the time when it has one).</summary>
    public class DateFieldControl : FieldControl
    {
        private readonly bool _hasTime;

        public DateFieldControl(bool hasTime) : base(new MRUEdit { DropDownStyle = ComboBoxStyle.DropDown }, false)
        {
            _hasTime = hasTime;
        }

        public override string FormattedValue
        {
            get
            {
                DateTime date;
                if (!DateTime.TryParse(LeftValue, CultureInfo.CurrentCulture, DateTimeStyles.None, out date)
                    && !DateTime.TryParse(LeftValue, CultureInfo.InvariantCulture, DateTimeStyles.None, out date))
                    return LeftValue;
                return date.ToString(_hasTime ? "yyyy-MM-dd HH:mm:ss" : "yyyy-MM-dd", CultureInfo.InvariantCulture);
            }
        }
    }
}
