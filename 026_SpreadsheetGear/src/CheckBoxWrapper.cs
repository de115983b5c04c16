using System.Windows.Forms;
using SpreadsheetGear.Windows.Forms;
using SpreadsheetGear;
using SpreadsheetGear.Shapes;

/// <summary>
/// Checkbox wrapper.
/// </summary>
class CheckBoxWrapper : CheckBox
{
	
}
