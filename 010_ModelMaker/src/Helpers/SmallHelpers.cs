using System;
using System.IO;
using FenbeRo;
using Microsoft.VisualBasic;

namespace ModelMaker
{
	/// <summary>The wording of unit mismatches.</summary>
	public static class UnitMismatchMessage
	{
		public static string DimensionlessResultButStated(IUnit statedUnits)
		{
			return "The formula gives a result with no units, but the item's units are " + statedUnits?.ExternalRepresentation + ".";
		}
	}

	/// <summary>File names of the workbooks built from a model.</summary>
	public static class FileNames
	{
		/// <summary>
		/// The workbook's name for a model file: beside it, with the model's name (characters a
		/// file name cannot hold replaced by "_") and the extension of the save format
		/// (.xlsm for macro-enabled workbooks, .xls for Excel 97-2003, else .xlsx).
		/// </summary>
		public static string GetValidFileName(string modelFilePath, SpreadsheetGear.FileFormat saveFormat)
		{
			string folder = Path.GetDirectoryName(modelFilePath ?? "") ?? "";
			string name = Path.GetFileNameWithoutExtension(modelFilePath ?? "");
			if (string.IsNullOrWhiteSpace(name)) { name = "Model"; }
			foreach (char c in Path.GetInvalidFileNameChars()) { name = name.Replace(c, '_'); }
			string extension = saveFormat == SpreadsheetGear.FileFormat.Excel8 ? ".xls"
				: saveFormat.ToString().IndexOf("MacroEnabled", StringComparison.Ordinal) >= 0 ? ".xlsm" : ".xlsx";
			return Path.Combine(folder, name + extension);
		}
	}

	/// <summary>Little extras the user can find; each is shown once per user.</summary>
	public enum EasterEggs
	{
		eggIngestSelection
	}

	public static class EasterEgg
	{
		private const string appName = "Calmeto";
		private const string section = "EasterEggs";

		/// <summary>
		/// The first time the user finds the egg, tells them what they found; later finds show
		/// nothing.
		/// </summary>
		public static void ShowKeyIfAvailable(EasterEggs egg, object where)
		{
			if (UIGlobals.SuppressAlerts) { return; }
			string key = egg.ToString();
			if (Interaction.GetSetting(appName, section, key, "") == "shown") { return; }
			Interaction.SaveSetting(appName, section, key, "shown");
			switch (egg)
			{
				case EasterEggs.eggIngestSelection:
					Messaging.ShowInfo("You can read just a few rows of a spreadsheet into the model: select them and read them in, as you just did.");
					break;
			}
		}
	}
}
