namespace UINext
{
	/// <summary>
	/// A window the controller can show and close without knowing whether it is WPF or WinForms.
	/// </summary>
	public interface IWindow
	{
		void Show();
		void Close();
	}

	/// <summary>
	/// A view whose view model is set from outside.
	/// </summary>
	public interface IView
	{
		object DataContext { get; set; }
	}

	/// <summary>
	/// A window shown modally; true when the user confirmed it.
	/// </summary>
	public interface IDialogWindow : IWindow, IView
	{
		bool? ShowDialog();
	}

	/// <summary>
	/// The windows the window service builds.
	/// </summary>
	public enum WindowKinds
	{
		MainWindow,
		ImportComponentWindow,
		ExternalLinksEditorWindow,
		/// <summary>The main window under the name the controller uses.</summary>
		MainView = MainWindow,
		/// <summary>The component import window under the name the controller uses.</summary>
		ImportComponent = ImportComponentWindow
	}

	/// <summary>
	/// Builds a window of the given kind; args are per kind (WPFWindowService says which).
	/// </summary>
	public interface IWindowService
	{
		IWindow CreateWindow(WindowKinds windowKind, params object[] args);
	}
}
