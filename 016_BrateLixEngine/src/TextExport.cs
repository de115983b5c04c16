using System;
using System.Collections.Generic;
using System.Linq;
using FenbeRo;

namespace BrateLix.Engine
{
    /// <summary>
    /// Says what this process holds that Calmeto's text rendering of the model cannot carry
    /// <para/>
    /// The text is a rendering of the model: the file's own layout is Calmeto's, its period-override lines come back as the loop formulas they stand for, and a project's own additions to the model do not travel.
    /// </summary>
    internal static class TextExport
    {
        /// <summary>
        /// Text not read from a project file is described as a rendering only; nothing is counted.
        /// </summary>
        public static string WhatTheTextLeavesOut(IProject project, bool fromProjectFile)
        {
            if (!fromProjectFile)
                return "this is Calmeto's rendering of the model, not the file's own text: the layout is Calmeto's, and period-override (<p>) lines come back as the IF formulas they stand for";

            var parts = new List<string>();
            // Any failure while counting keeps whatever was counted so far; the message is still
            // returned.
            try
            {
                var nodes = project.EquationNodes().ToList();
                AddCount(parts, nodes.Count(i => !string.IsNullOrWhiteSpace(i.Comment)), "item comment");
                AddCount(parts, nodes.Count(i => !string.IsNullOrEmpty(i.NumberFormatOverride)), "item number format");
                // NaN marks an unset limit, so an item counts if either Min or Max is set.
                AddCount(parts, nodes.Count(i => !double.IsNaN(i.Max) || !double.IsNaN(i.Min)), "item with min/max limits", "items with min/max limits");
                AddCount(parts, nodes.Count(i => i.ValidValues != null && i.ValidValues.Count > 0), "list of valid values", "lists of valid values");
                AddCount(parts, nodes.Count(i => i.HasExternalLinks), "item linked to external data", "items linked to external data");
                AddCount(parts, project.ScenariosInModel == null ? 0 : project.ScenariosInModel.Count, "scenario name");
                AddCount(parts, project.CasesInModel == null ? 0 : project.CasesInModel.Count, "case name");
                AddCount(parts, project.ProblemsSuppressedByUser == null ? 0 : project.ProblemsSuppressedByUser.Count, "hidden problem");
                AddCount(parts, project.DimensionlessUnitWords == null ? 0 : project.DimensionlessUnitWords.Count, "project unit word");
                // Standard number formats and the description are only read from the concrete
                // project type.
                var concrete = project as ModelMaker.Models.Project;
                if (concrete != null)
                {
                    AddCount(parts, concrete.StandardNumberFormats == null ? 0 : concrete.StandardNumberFormats.Count, "standard number format");
                    if (!string.IsNullOrWhiteSpace(concrete.Description)) parts.Add("the model description");
                }
                if (!string.IsNullOrEmpty(project.Password) || project.ProtectBook) parts.Add("workbook protection");
            }
            catch (Exception) { /* reading the extras is best-effort; the model itself still reads fine */ }

            // Always listed, so the message never ends with an empty list.
            parts.Add("the diagram layout and display settings");
            return "the text leaves out what this project holds beyond its model: " + string.Join(", ", parts)
                + ". Pasting the text back into Calmeto with replace, or saving it as a new project, loses them";
        }

        private static void AddCount(List<string> parts, int count, string one, string many = null)
        {
            // Zero counts are omitted; plurals default to adding "s", e.g. 1 "case name", 3 "case
            // names", with explicit forms where that does not fit.
            if (count > 0) parts.Add(count + " " + (count == 1 ? one : (many ?? one + "s")));
        }
    }
}
