using System.Windows;
using System.Windows.Threading;
using UINext.Views;

namespace ModelMaker.ViewServiceProvider
{
	/// <summary>
	/// What the controller (MainScreen, AppContainer) asks of the WPF main window.
	/// </summary>
	public interface IMainWindowServiceProvider : UINext.IWindow
	{
		void Activate();
		new void Show();
		new void Close();
		/// <summary>Closes the window for good (Close may only hide it).</summary>
		void ForceClose();
		object DataContext { get; set; }
		Window GetWindow();
		Syncfusion.Windows.Tools.Controls.Ribbon GetMainRibbon();
		bool FocusOnReportView { get; }
		MainWindowControl MainWindowControl { get; }
		ReportsTabControl MainReportsTabControl { get; }
		IMainWindowControlServiceProvider MainWindowControlServiceProvider { get; }
		bool IsClosed { get; }
		bool IsHidden { get; }
		Dispatcher UIDispatcher { get; }
	}

	/// <summary>
	/// What the controller asks of the main window's content: its view model and the spreadsheet
	/// preview's host.
	/// </summary>
	public interface IMainWindowControlServiceProvider
	{
		object DataContext { get; }
		PreviewWindow GetPreviewWindow();
		ISpreadsheetPreviewHost GetSpreadsheetPreviewHost(SpreadsheetHostKind hostKind);
	}
}
