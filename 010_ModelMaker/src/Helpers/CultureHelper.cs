using System;
using System.Collections.Generic;
using System.Globalization;

namespace ModelMaker
{
	/// <summary>
	/// Words that depend on the user's language.
	/// </summary>
	public static class CultureHelper
	{
		private static readonly Dictionary<string, string> dateWords = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
		{
			{ "en", "date" }, { "de", "datum" }, { "nl", "datum" }, { "fr", "date" }, { "es", "fecha" },
			{ "it", "data" }, { "pt", "data" }, { "sv", "datum" }, { "da", "dato" }, { "nb", "dato" }
		};

		/// <summary>
		/// True when the text is the word for "date", in English or in the culture's language.
		/// </summary>
		public static bool IsDateText(string text, CultureInfo culture, bool ignoreCase)
		{
			if (string.IsNullOrWhiteSpace(text)) { return false; }
			var comparison = ignoreCase ? StringComparison.OrdinalIgnoreCase : StringComparison.Ordinal;
			string trimmed = text.Trim();
			if (string.Equals(trimmed, "date", comparison)) { return true; }
			string language = (culture ?? CultureInfo.InvariantCulture).TwoLetterISOLanguageName;
			return dateWords.TryGetValue(language, out string word) && string.Equals(trimmed, word, comparison);
		}
	}
}
