/*
 * Binds the language model type to the generic DefaultSettings loader and passes through the file
 * name and whether loading shows messages.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using Mitero.AutoCAD.Library;
using Mitero.Translations;
using BrimeRix.ACADLib;

namespace BrimeRix.Acad.Tools
{
    internal class InitLanguage : DefaultSettings<LanguageModel>
    {
        public InitLanguage(string FileName, bool showMessages) :
            base(FileName, showMessages)
        {
        }
    }
}
