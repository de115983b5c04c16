using System.Windows.Forms;
using SpreadsheetGear.Windows.Forms;
using SpreadsheetGear;
using SpreadsheetGear.Shapes;

/// <summary>
/// Radiobutton wrapper.
/// </summary>
class RadioButtonWrapper : RadioButton
{
	
}
