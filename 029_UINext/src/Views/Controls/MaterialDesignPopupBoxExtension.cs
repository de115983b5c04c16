/*
 * A PopupBox whose class handler, registered once in the static constructor, marks every
 * LostMouseCapture event reaching an instance as handled. After the template is applied, it
 * exposes the template's PART_Popup element as Popup.
 */
using MaterialDesignThemes.Wpf;
using System.Windows;
using System.Windows.Controls.Primitives;
using System.Windows.Input;

namespace UINext.Views.Controls;

public class MaterialDesignPopupBoxExtension : MaterialDesignThemes.Wpf.PopupBox
{
	static MaterialDesignPopupBoxExtension()
	{
		EventManager.RegisterClassHandler(typeof(MaterialDesignPopupBoxExtension),
			Mouse.LostMouseCaptureEvent, new MouseEventHandler(OnLostMouseCapture));
	}

	public MaterialDesignThemes.Wpf.PopupEx? Popup { get; private set; }

	private static void OnLostMouseCapture(object sender, MouseEventArgs e)
	{
		e.Handled = true;
	}

	private const string PartPopup = "PART_Popup";

	public override void OnApplyTemplate()
	{
		base.OnApplyTemplate();
		// Popup stays null if the template has no PART_Popup or that part is not a PopupEx.
		Popup = GetTemplateChild(PartPopup) as MaterialDesignThemes.Wpf.PopupEx;
	}
}
