using System.Windows.Forms;
using System.Drawing;
using SpreadsheetGear.Windows.Forms;
using SpreadsheetGear;
using SpreadsheetGear.Shapes;

/// <summary>
/// WrapperLineDashStyle SubMenu.
/// </summary>
class WrapperLineDashStyleSubMenu : WrapperSubMenu<WrapperLineDashStyleComboBox._Item>
{
	//
	// Members
	//
	private WrapperLineDashStyleComboBox _ComboBox;

	//
	// Constructor.
	//

	/// <summary>
	/// Constructor.
	/// </summary>
	public WrapperLineDashStyleSubMenu() : base()
	{

	}

	//
	// Methods.
	//

	/// <summary>
	/// Return the ComboBox
	/// </summary>
	/// <returns>ComboBox.</returns>
	internal override WrapperComboBox<WrapperLineDashStyleComboBox._Item> CreateComboBox()
	{
		// The created combo box is kept so that ComboBox, Color and LineDashStyle can reach it.
		// These members need this method to have run first.
		return _ComboBox = new WrapperLineDashStyleComboBox();
	}

	//
	// Properties.
	//

	/// <summary>
	/// The hosted ComboBox.
	/// </summary>
	internal WrapperLineDashStyleComboBox ComboBox
	{
		get
		{
			return _ComboBox;
		}
	}

	/// <summary>
	/// Style.Color.
	/// </summary>
	internal Color Color
	{
		get
		{
			return ComboBox.Color;
		}
		set
		{
			// The submenu repaints only when the color changes. The combo box invalidates itself
			// as well.
			if (ComboBox.Color != value){
				ComboBox.Color = value;
				Invalidate();
			}
		}
	}

	/// <summary>
	/// LineDashStyle.
	/// </summary>
	internal LineDashStyle LineDashStyle
	{
		get
		{
			return ComboBox.LineDashStyle;
		}
		set
		{
			// Selection goes through the combo box, which matches by style.
			ComboBox.LineDashStyle = value;
		}
	}

} // WrapperLineDashStyleSubMenu class.
