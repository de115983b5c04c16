using System;
using System.Collections.Generic;
using System.IO;
using Newtonsoft.Json;

namespace Mitero.Translations
{
    /// <summary>
    /// The maker's translation service. Each product keeps its languages in its own folder under the
    /// language folder: &lt;language folder&gt;/&lt;product&gt;/&lt;language&gt;.json, a JSON object that maps
    /// each English text to its translation. A text that has no translation is shown as it is.
    /// </summary>
    public class TranslationManager
    {
        public static TranslationManager Instance { get; } = new TranslationManager();

        private Dictionary<string, string> _texts = new Dictionary<string, string>();

        public string Product { get; private set; }
        public string ProductFolder { get; private set; }
        public string CurrentLanguage { get; private set; } = "English";

        /// <summary>Chooses the product whose language files are used; its folder is the product name under languageFolder.</summary>
        public void SetProduct(string product, string languageFolder)
        {
            Product = product;
            ProductFolder = Path.Combine(PathFix(languageFolder), product);
            _texts = new Dictionary<string, string>();
        }

        /// <summary>Loads the language file of the current product; a missing file leaves the texts untranslated.</summary>
        public void SetCurrentLanguage(string language)
        {
            if (ProductFolder == null) throw new InvalidOperationException("SetProduct must be called before SetCurrentLanguage.");
            CurrentLanguage = language;
            var file = Path.Combine(ProductFolder, language + ".json");
            _texts = File.Exists(file)
                ? JsonConvert.DeserializeObject<Dictionary<string, string>>(File.ReadAllText(file)) ?? new Dictionary<string, string>()
                : new Dictionary<string, string>();
        }

        public string Translate(string text)
        {
            if (string.IsNullOrEmpty(text)) return text;
            return _texts.TryGetValue(text, out var t) && !string.IsNullOrEmpty(t) ? t : text;
        }

        internal static string PathFix(string path) => path?.Replace('\\', Path.DirectorySeparatorChar);
    }

    /// <summary>The language the user chose; kept in the language settings file.</summary>
    public class LanguageModel
    {
        public string CurrentLanguage;

        public LanguageModel()
        {
            CurrentLanguage = "English";
        }
    }
}
