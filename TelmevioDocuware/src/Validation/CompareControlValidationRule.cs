/*
 * Compares a validated control against another control, handling blank text before deferring to
 * the base comparison.
 */
using DevExpress.XtraEditors.DXErrorProvider;
using System.Windows.Forms;

namespace Telmevio.Docuware.Validation
{

	public class CompareControlValidationRule : CompareAgainstControlValidationRule
	{

		public bool AcceptEmptyValue { get; set; }

		public override bool Validate(Control control, object value)
		{
			// Both blank passes; a blank validated control alone fails unless AcceptEmptyValue is
			// true.
			if(string.IsNullOrWhiteSpace(Control.Text) && string.IsNullOrWhiteSpace(control.Text))
				return true;
			if(!AcceptEmptyValue && string.IsNullOrWhiteSpace(control.Text))
				return false;
			return base.Validate(control, value);
		}
	}
}
