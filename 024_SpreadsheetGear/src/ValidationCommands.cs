/*
 * 訧 keeps a snapshot of one data-validation rule: type, operator, alert style, four flags, two
 * formulas and four texts. CaptureFrom reads the active validator's range, or fixed defaults when
 * it has no rule. It replaces the snapshot and returns true only on the first capture or when any
 * field differs. IsSameAs compares two snapshots, and ApplyTo writes one to a range, replacing any
 * rule already there.
 */
using SpreadsheetGear;

internal abstract class ValidationCommands
{
	internal class 訧
	{
		internal ValidationType type;

		internal ValidationOperator 謮;

		internal ValidationAlertStyle 谵;

		internal string 贼;

		internal string 蹃;

		internal string 轊;

		internal string 遑;

		internal string 酘;

		internal string 鉟;

		internal bool 鍦;

		internal bool 鑭;

		internal bool 镴;

		internal bool 陻;

		/// <summary>
		/// False until the first CaptureFrom, which then always stores the values and returns true,
		/// even when they match the field defaults.
		/// </summary>
		private bool captured;

		internal bool IsSameAs(訧 other)
		{
			// Compares every setting but not captured. string.Equals is ordinal and
			// case-sensitive, and treats two nulls as equal.
			return type == other.type && 謮 == other.謮 && 谵 == other.谵 && 鍦 == other.鍦 && 鑭 == other.鑭 && 陻 == other.陻 && 镴 == other.镴 && string.Equals(贼, other.贼) && string.Equals(蹃, other.蹃) && string.Equals(鉟, other.鉟) && string.Equals(酘, other.酘) && string.Equals(遑, other.遑) && string.Equals(轊, other.轊);
		}

		internal bool CaptureFrom(絜 context)
		{
			釄 activeValidator = context.륩().ActiveValidator;
			ValidationType validationType;
			ValidationOperator operator_;
			ValidationAlertStyle alertStyle;
			bool ignoreBlank;
			bool inCellDropdown;
			bool showInputMessage;
			bool showError;
			string formula;
			string formula2;
			string inputTitle;
			string inputMessage;
			string errorTitle;
			string errorMessage;
			// The rule is read only when 슨() holds and the range has validation. Each text passes
			// through 힠.訧 with true before it is stored.
			if (activeValidator.슨() && activeValidator.䁓().HasValidation)
			{
				SpreadsheetGear.IValidation validation = activeValidator.䁓().Validation;
				validationType = validation.Type;
				operator_ = validation.Operator;
				alertStyle = validation.AlertStyle;
				ignoreBlank = validation.IgnoreBlank;
				inCellDropdown = validation.InCellDropdown;
				showInputMessage = validation.ShowInputMessage;
				showError = validation.ShowError;
				formula = 힠.訧(validation.Formula1, true);
				formula2 = 힠.訧(validation.Formula2, true);
				inputTitle = 힠.訧(validation.InputTitle, true);
				inputMessage = 힠.訧(validation.InputMessage, true);
				errorTitle = 힠.訧(validation.ErrorTitle, true);
				errorMessage = 힠.訧(validation.ErrorMessage, true);
			}
			else
			{
				// Defaults used when there is no rule: InputOnly with the Default operator and
				// Stop alert, all four flags true, and every formula and text null.
				validationType = ValidationType.InputOnly;
				operator_ = ValidationOperator.Default;
				alertStyle = ValidationAlertStyle.Stop;
				ignoreBlank = true;
				inCellDropdown = true;
				showInputMessage = true;
				showError = true;
				formula = (formula2 = (inputTitle = (inputMessage = (errorTitle = (errorMessage = null)))));
			}
			// A single differing field, or the first capture, replaces the whole snapshot and
			// returns true. An exact match leaves the fields untouched and returns false.
			if (!captured || validationType != type || operator_ != this.謮 || alertStyle != this.谵 || ignoreBlank != 鍦 || inCellDropdown != 鑭 || showInputMessage != 陻 || showError != 镴 || !string.Equals(formula, this.贼) || !string.Equals(formula2, this.蹃) || !string.Equals(inputTitle, 鉟) || !string.Equals(inputMessage, this.酘) || !string.Equals(errorTitle, this.遑) || !string.Equals(errorMessage, 轊))
			{
				type = validationType;
				this.謮 = operator_;
				this.谵 = alertStyle;
				this.鍦 = ignoreBlank;
				this.鑭 = inCellDropdown;
				this.陻 = showInputMessage;
				this.镴 = showError;
				this.贼 = formula;
				this.蹃 = formula2;
				this.鉟 = inputTitle;
				this.酘 = inputMessage;
				this.遑 = errorTitle;
				this.轊 = errorMessage;
				this.captured = true;
				return true;
			}
			return false;
		}

		internal void ApplyTo(IRange range)
		{
			// Any existing rule is deleted first, so Add starts from an empty validation instead
			// of merging with old settings.
			if (range.HasValidation)
			{
				range.Validation.Delete();
			}
			IValidation validation = range.Validation;
			// Add takes type, alert style, operator and both formulas. The texts and flags are set
			// afterwards on the same validation object.
			validation.Add(type, 谵, 謮, 贼, 蹃);
			validation.InputTitle = 鉟;
			validation.InputMessage = 酘;
			validation.ErrorTitle = 遑;
			validation.ErrorMessage = 轊;
			validation.ShowInputMessage = 陻;
			validation.ShowError = 镴;
			validation.IgnoreBlank = 鍦;
			validation.InCellDropdown = 鑭;
		}
	}
}
