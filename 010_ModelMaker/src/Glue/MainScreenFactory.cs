using NetOffice.ExcelApi;

namespace ModelMaker
{
	/// <summary>
	/// The one MainScreen (controller) of the program: makes it for a model file and drops it.
	/// </summary>
	public static class MainScreenFactory
	{
		/// <summary>The MainScreen in use, or null.</summary>
		public static MainScreen SingleScreenInstance => MainScreen.Instance;

		/// <summary>
		/// A new MainScreen with the model at modelFile (a file name, or with treatAsFileName
		/// false a model description) open; it becomes the single instance.
		/// </summary>
		public static MainScreen NewScreen(Application excelApp, string modelFile, bool viewerMode, bool treatAsFileName)
		{
			return new MainScreen(excelApp, modelFile, treatAsFileName, viewerMode);
		}

		/// <summary>Forgets the MainScreen in use without asking to save it, and disposes it.</summary>
		public static void ForceDropExistingInstance()
		{
			var existing = MainScreen.Instance;
			MainScreen.Instance = null;
			if (existing != null && !existing.IsDisposed)
			{
				existing.Dispose();
			}
		}
	}
}
