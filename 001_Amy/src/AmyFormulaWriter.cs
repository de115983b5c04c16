/*
 * Generates formulas for a project's report lines one at a time and follows any new names those
 * formulas mention. For each report line and its meaning, a summary and few-shot examples are
 * fetched from the wrapper, and a formula is requested and handed to the addFormulasModel
 * callback. Bracketed names in that formula that are not yet project items are then handled the
 * same way, recursively, with a depth limit.
 */
using FenbeRo;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Amy
{
    class AmyFormulaWriter
    {        
        /// <summary>
        /// Matches one bracketed token such as "[Cost]"; the contents cannot include ']', so names
        /// stop at the first closing bracket.
        /// </summary>
        static System.Text.RegularExpressions.Regex names =
                new System.Text.RegularExpressions.Regex(@"\[[^\]]*\]",
                System.Text.RegularExpressions.RegexOptions.Compiled);


        internal static void addFormulasForReportLines(AmyWrapperBase amyWrapper, IProject proj,
            Action<string> updateText, Action<string, bool> addFormulasModel)
        {
            addFormulasForReportLinesAmy2(amyWrapper, proj, updateText, addFormulasModel);
        }

        private static void addFormulasForReportLinesAmy2(AmyWrapperBase amyWrapper,
            IProject proj,
            Action<string> updateText, Action<string, bool> addFormulasModel)
        {
            try
            {
                foreach (var pair in TextConverter.ListOfReportLinesAndMeanings(proj, true, true))
                {
                    var reportLineName = pair.Key;
                    var relevantSummary = amyWrapper.GetRelevantSummary(reportLineName);
                    // The examples are built once per top-level report line and reused for every
                    // name found beneath it during recursion.
                    string examples = amyWrapper.FewShotComponents($"Here is a summary of requirements:\n{relevantSummary}\n\n" +
                        $"The task is to write a formula for {reportLineName}, which means {pair.Value}."
                        , 0d, 3);
                    addFormulasOneReportLineAmy2(amyWrapper,proj, reportLineName, examples, updateText, addFormulasModel, 0);
                }
            }
            catch (Exception)
            {
                throw;
            }
        }

        private const int maxAllowedFormulaDepth = 3; // formulas can be added for reportlines that don't yet exist, as their use in existing formulas is discovered. The hierarchy will be followed to a maximum depth of maxAllowedFormulaDepth

        private static void addFormulasOneReportLineAmy2(AmyWrapperBase amyWrapper,
            IProject proj, string reportLineName, string examples,
            Action<string> updateText, Action<string, bool> addFormulasModel, int formulaDepth)
        {
            // Depth starts at 0, so calls at depths 0 to 3 run and depth 4 stops: four levels in
            // all.
            if (formulaDepth > maxAllowedFormulaDepth)
            {
                return;
            }
            // Read again on each call, so the new-name check uses the project's current item list.
            List<string> existingLines = TextConverter.listOfItems(proj);
            var result = amyWrapper.WriteOneFormulaOrAssumptionFor(examples, reportLineName);
            // The parent's formula goes to the callback before any of the names it refers to are
            // processed.
            addFormulasModel(result, false);
            foreach (string name in extractNewItems(result, existingLines))
            {
                addFormulasOneReportLineAmy2(amyWrapper, proj, name, examples, updateText, addFormulasModel,formulaDepth+1);
            }
        }

        /// <summary>
        /// Returns the distinct bracketed names that are not existing items, in order of first
        /// appearance; e.g. "[Revenue]-[Cost]+[Cost]" with existing {Revenue} gives ["Cost"].
        /// </summary>
        private static List<string> extractNewItems(string formulaBasedOnExamples, List<string> existingLines)
        {
            var ret = new List<string>();

            foreach (object match in names.Matches(formulaBasedOnExamples))
            {
                string name = match.ToString().TrimEnd(']').TrimStart('[');

                if (!existingLines.Contains(name) && !ret.Contains(name))
                {
                    ret.Add(name);
                }
            }
            return ret;
        }

    }
}
