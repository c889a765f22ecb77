// Stand-in for the DevExpress validation provider (DevExpress.XtraEditors.DXErrorProvider): rules
// registered per control, run on Validate, with failures shown by a WinForms ErrorProvider.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

namespace DevExpress.XtraEditors.DXErrorProvider
{
    public enum ValidationMode { Default, Manual, Auto }

    public enum ErrorType { None, Default, Information, Warning, Critical, User1, User2, User3, User4, User5, User6, User7, User8, User9 }

    public enum ConditionOperator { None, Equals, NotEquals, Between, NotBetween, Less, Greater, GreaterOrEqual, LessOrEqual, BeginsWith, EndsWith, Contains, NotContains, Like, NotLike, IsBlank, IsNotBlank, AnyOf, NotAnyOf }

    public class ValidationFailedEventArgs : EventArgs
    {
        public ValidationFailedEventArgs(string errorText)
        {
            ErrorText = errorText;
        }

        public string ErrorText { get; }
    }

    public delegate void ValidationFailedEventHandler(object sender, ValidationFailedEventArgs e);

    public class ValidationRule
    {
        public string ErrorText { get; set; }
        public ErrorType ErrorType { get; set; }

        /// <summary>
        /// Every value passes in this stub, whereas the DevExpress ValidationRule checks its
        /// ConditionOperator and values, which this class does not carry.
        /// </summary>
        public virtual bool Validate(Control control, object value)
        {
            return true;
        }
    }

    /// <summary>Valid when the control's value equals that of the other control.</summary>
    public class CompareAgainstControlValidationRule : ValidationRule
    {
        public Control Control { get; set; }

        public override bool Validate(Control control, object value)
        {
            return Control != null && string.Equals(Convert.ToString(DXValidationProvider.ValueOf(Control)), Convert.ToString(value));
        }
    }

    public class DXValidationProvider : Component, ISupportInitialize
    {
        private readonly Dictionary<Control, ValidationRule> _rules = new Dictionary<Control, ValidationRule>();
        private readonly ErrorProvider _errors = new ErrorProvider();

        public DXValidationProvider()
        {
        }

        public DXValidationProvider(IContainer container) : this()
        {
            container?.Add(this);
        }

        /// <summary>
        /// Only stored here: no mode makes the stub validate on its own, whereas DevExpress Auto
        /// mode validates a control when it loses focus.
        /// </summary>
        public ValidationMode ValidationMode { get; set; }

        public event ValidationFailedEventHandler ValidationFailed;

        public void SetValidationRule(Control control, ValidationRule rule)
        {
            _rules[control] = rule;
        }

        /// <summary>Runs the control's rule on its value; a failure is shown at the control and reported.</summary>
        public bool Validate(Control control)
        {
            ValidationRule rule;
            if (!_rules.TryGetValue(control, out rule) || rule.Validate(control, ValueOf(control)))
            {
                _errors.SetError(control, string.Empty);
                return true;
            }
            _errors.SetError(control, rule.ErrorText ?? string.Empty);
            ValidationFailed?.Invoke(this, new ValidationFailedEventArgs(rule.ErrorText));
            return false;
        }

        internal static object ValueOf(Control control)
        {
            return control is NumericUpDown spin ? (object)spin.Value : control.Text;
        }

        public void BeginInit() { }
        public void EndInit() { }
    }
}
