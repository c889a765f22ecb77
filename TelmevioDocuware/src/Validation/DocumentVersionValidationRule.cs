/*
 * Validates a control by comparing the DocumentVersion held in its Tag against a fixed base value
 * with a configurable operator. The operator defaults to Greater, and the setter limits it to the
 * six comparison kinds that Validate handles.
 */
using DevExpress.XtraEditors.DXErrorProvider;
using System;
using System.Windows.Forms;

namespace Telmevio.Docuware.Validation
{
	public class DocumentVersionValidationRule : ValidationRule
	{
		private ConditionOperator _conditionOperator = ConditionOperator.Greater;
		public ConditionOperator ConditionOperator
		{
			get => _conditionOperator;
			set
			{
				// Rejects any other ConditionOperator, throwing NotSupportedException, so Validate
				// only sees the handled cases.
				if(value != ConditionOperator.Greater && value != ConditionOperator.GreaterOrEqual && value != ConditionOperator.Less && value != ConditionOperator.LessOrEqual && value != ConditionOperator.Equals && value != ConditionOperator.NotEquals)
					throw new NotSupportedException("This operator is not supported. Only Greater, GreaterOrEqual, Less, LessOrEqual, Equals and NotEquals are supported.");
				_conditionOperator = value;
			}
		}


		public DocumentVersion ComparisonBaseValue { get; set; }

		public override bool Validate(Control control, object value)
		{
			// A control whose Tag holds no DocumentVersion, including a null Tag, counts as valid.
			if (!(control.Tag is DocumentVersion controlValue))
				return true;

			// The base value is the left operand, so Greater passes only when ComparisonBaseValue
			// exceeds the tagged version.
			switch(ConditionOperator)
			{
				case ConditionOperator.Equals:
					return ComparisonBaseValue == controlValue;
				case ConditionOperator.NotEquals:
					return ComparisonBaseValue != controlValue;
				case ConditionOperator.Less:
					return ComparisonBaseValue < controlValue;
				case ConditionOperator.Greater:
					return ComparisonBaseValue > controlValue;
				case ConditionOperator.GreaterOrEqual:
					return ComparisonBaseValue.CompareTo(controlValue) >= 0;
				case ConditionOperator.LessOrEqual:
					return ComparisonBaseValue.CompareTo(controlValue) <= 0;
			}
			return false;
		}
	}
}
