using System.Globalization;
using NetOffice.OfficeApi.Enums;

namespace ModelMaker
{
    /// <summary>
    /// ModelMaker cannot assume an English system environment, and we
    /// need to be able to supply LCID (Locale ID) equivalents to System.Threading.
    /// 
    /// ['b162c'] ModelMaker uses fields ExcelLanguageCode and Culture to
    /// support localization.
    /// </summary>
    // ReSharper disable once InconsistentNaming
    internal class LocalizationSettings
    {
        internal readonly MsoLanguageID ExcelLanguageCode;
        internal readonly CultureInfo Culture;

        internal LocalizationSettings(MsoLanguageID LanguageCode, CultureInfo pCulture)
        {
            ExcelLanguageCode = LanguageCode;
            Culture = pCulture;
        }

        /// <summary>
        /// The defaults are US English for the Office language and the invariant culture for
        /// formatting.
        /// </summary>
        internal LocalizationSettings()
        {
            ExcelLanguageCode = MsoLanguageID.msoLanguageIDEnglishUS;
            Culture = CultureInfo.InvariantCulture;
        }
    }
}
