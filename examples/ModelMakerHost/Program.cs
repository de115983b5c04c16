// Does the Excel add-in's part for ModelMaker: the add-in hands its Excel to
// AppContainerManager.CreateAppContainer and runs the container, whose thread builds the WPF main
// window (029) and the MainScreen controller (010), then opens the model. Here the Excel is the
// stand-in of stubs/NetOffice. The main window needs WPF, so the program runs on Windows;
// under Mono the container's thread stops where the window is made.
//   ModelMakerHost [model.obz]   (default: revenue.obz beside the program)
using System;
using System.IO;
using ModelMaker;
using NetOffice.ExcelApi;

internal static class Program
{
	[STAThread]
	private static int Main(string[] args)
	{
		string model = Path.GetFullPath(args.Length > 0 ? args[0] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "revenue.obz"));
		var excel = new Application();
		AppContainer container = AppContainerManager.CreateAppContainer(excel, model, false, true);
		if (!AppContainerManager.TryRunAppContainer(container))
		{
			Console.Error.WriteLine("The model window could not be started.");
			return 1;
		}
		Console.WriteLine("Started " + container + " with " + model + ". Close the model window to end.");
		while (container.IsRunning)
			System.Threading.Thread.Sleep(500);
		return 0;
	}
}
