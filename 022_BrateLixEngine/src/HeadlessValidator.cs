/*
 * Validates a project and returns its problem list, taking a full pass through the core diagram
 * validator when the options singleton yields a template book, and a reduced structural pass
 * otherwise or when the full pass throws. Both paths append node-level findings and store the list
 * in the project's ProblemsFound before returning it. Each fallback adds a reason to the caller's
 * warnings list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ModelMaker;
using FenbeRo;

namespace BrateLix.Engine
{
    /// <summary>
    /// Headless replica of the shell's validation, without message boxes.
    /// </summary>
    internal static class HeadlessValidator
    {
        /// <summary>
        /// The warnings list must be non-null whenever a fallback occurs, since both fallback
        /// branches add to it.
        /// </summary>
        public static List<IProblem> Validate(IProject project, List<string> warnings)
        {
            ModelMakerOptions options = null;
            bool templateBookAvailable = false;
            try
            {
                options = ModelMakerOptions.Instance;
                templateBookAvailable = options.TemplateBook != null;
            }
            catch
            {
                // Any exception while reading the options or its template book is treated as the
                // template book being unavailable.
                templateBookAvailable = false;
            }

            if (templateBookAvailable)
            {
                try
                {
                    return RunFullValidation(project, options);
                }
                catch (Exception ex)
                {
                    // A full-pass exception is recorded as a warning, then control falls through
                    // to the degraded path below.
                    warnings.Add("full validation failed (" + ex.GetType().Name + ": " + ex.Message + "); falling back to structural checks only");
                }
            }
            else
            {
                warnings.Add("full validation unavailable (no Excel template at ModelMakerOptions.ExcelTemplateLocation); structural checks only");
            }

            return RunDegradedValidation(project);
        }

        private static List<IProblem> RunFullValidation(IProject project, ModelMakerOptions options)
        {
            var validator = new DiagramValidator();
            var problems = validator.ValidateDiagram(project, null, options, false, true, false, false);

            // Structural checks the core validator does not perform.
            AppendNodeLevelFindings(project, problems);

            project.ProblemsFound = problems;

            return problems;
        }

        private static List<IProblem> RunDegradedValidation(IProject project)
        {
            var equationNodes = project.EquationNodes().ToList();
            var timeUnit = Unit.TimeUnits(project.TimeNode((TimeAxis)0));

            // Unit validity.
            DiagramValidator.CheckUnitsValid(equationNodes, timeUnit);

            foreach (var node in equationNodes)                      // refresh colours like the full path
                node.UpdateColour();

            // On this path the returned list holds only node-level findings; the unit check above
            // adds nothing to it.
            var problems = new List<IProblem>();
            AppendNodeLevelFindings(project, problems);

            project.ProblemsFound = problems;

            return problems;
        }

        private static void AppendNodeLevelFindings(IProject project, List<IProblem> problems)
        {
            NodeLevelFindings.Append(project, problems);
        }
    }
}
