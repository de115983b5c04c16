// The types MessageDialog uses (written for this build from its callers: the library's own are
// among the missing internals).
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Imaging;

internal enum MessageButtons { OK, OKCancel, RetryCancel, YesNo, YesNoCancel }

internal enum MessageIcon { None, Stop, Warning, Information }

internal enum MessageDefaultButton { Button1, Button2, Button3 }

internal enum MessageResult { None, OK, Cancel, Retry, Yes, No }

internal static class IconLoader
{
	/// <summary>
	/// Loads an image resource of this assembly; null when the assembly holds no such image.
	/// </summary>
	internal static Image LoadImage(string name)
	{
		try
		{
			var source = new BitmapImage(new Uri("pack://application:,,,/SpreadsheetGear2023.Windows.WPF;component/Images/" + name));
			return new Image { Source = source };
		}
		catch (System.IO.IOException)
		{
			return null;
		}
	}
}

internal static class ControlHelper
{
	internal static void SetVisible(UIElement element, bool visible)
	{
		element.Visibility = visible ? Visibility.Visible : Visibility.Collapsed;
	}
}
