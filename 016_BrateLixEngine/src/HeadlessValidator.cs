/*
 * Validates a project and returns its problem list, which is also stored on project.ProblemsFound,
 * optionally computing a FormulaConstancy as well. Both public overloads funnel into the private
 * Validate, which picks a tier by whether the options singleton has a template book. If it does,
 * the full DiagramValidator pass runs; if it does not, or that pass throws, a warning goes into
 * the caller's list and degraded structural checks run instead. Both tiers append node-level
 * findings before storing the list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ModelMaker;
using FenbeRo;

namespace BrateLix.Engine
{
    // Tier logic: tier 1 = full DiagramValidator.ValidateDiagram; tier 2 = degraded
    // CheckUnitsValid + per-node UpdateColour + NodeLevelFindings.
    internal static class HeadlessValidator
    {
        // Validation only, no constancy pass.
        public static List<IProblem> Validate(
            IProject project, List<string> warnings)
        {
            // The private overload is passed false, so this discarded out value is always null.
            FormulaConstancy constancy_discard;
            return Validate(project, warnings, false, out constancy_discard);
        }

        // Validation plus the FormulaConstancy post-pass.
        public static List<IProblem> Validate(
            IProject project, List<string> warnings, out FormulaConstancy constancy)
        {
            return Validate(project, warnings, true, out constancy);
        }

        private static List<IProblem> Validate(
            IProject project, List<string> warnings, bool wantConstancy,
            out FormulaConstancy constancy)
        {
            // Assigned first so the out parameter is set on every path, including a failed tier 1
            // that falls through.
            constancy = null;

            ModelMakerOptions options = null;
            bool templateReady = false;
            // Reading the options singleton or its TemplateBook may throw, so either failure
            // counts as no template and leads to the warning branch.
            try
            {
                options = ModelMakerOptions.Instance;
                templateReady = (options.TemplateBook != null);
            }
            catch (Exception)
            {
                templateReady = false;
            }

            if (templateReady)
            {
                try
                {
                    var validator = new DiagramValidator();
                    var found = RunFullValidation(project, options, validator);
                    // Reuses the constancy the validator worked out during ValidateDiagram,
                    // running FormulaConstancy.WorkOut only when that is null.
                    constancy = wantConstancy
                                  ? (validator.WorkedOutConstancy ?? FormulaConstancy.WorkOut(project))
                                  : null;
                    return found;
                }
                catch (Exception e)
                {
                    // An exception from tier 1 or its constancy step becomes a warning with its
                    // type name and message, and control falls through to tier 2.
                    warnings.Add("full validation failed (" + e.GetType().Name + ": " + e.Message
                                 + "); falling back to structural checks only");
                }
            }
            else
            {
                warnings.Add("full validation unavailable "
                             + "(no Excel template at ModelMakerOptions.ExcelTemplateLocation); "
                             + "structural checks only");
            }

            var degraded = RunDegradedValidation(project);
            constancy = wantConstancy ? FormulaConstancy.WorkOut(project) : null;
            return degraded;
        }

        // Tier 1: full diagram-level validation, without formula evaluation.
        private static List<IProblem> RunFullValidation(
            IProject project, ModelMakerOptions options, DiagramValidator validator)
        {
            // checkFormulaErrors is false, so formulas are not evaluated here.
            var problems = validator.ValidateDiagram(
                project, null, options,
                /*silentchecks*/ false,
                /*checkUnitsValidity*/ true,
                /*checkFormulaErrors*/ false,
                /*bitmapMode*/ false);

            AppendNodeLevelFindings(project, problems);
            project.ProblemsFound = problems;
            return problems;
        }

        // Tier 2: degraded -- project-scope units check + per-node colourisation + the
        // node-level findings.
        private static List<IProblem> RunDegradedValidation(IProject project)
        {
            // Materialised because the nodes are enumerated twice, once by the units check and
            // once for colouring.
            var equationNodes = project.EquationNodes().ToList();
            var timeUnits = Unit.TimeUnits(project.TimeNode(TimeAxis.Primary));
            DiagramValidator.CheckUnitsValid(equationNodes, timeUnits);
            foreach (var node in equationNodes)
                node.UpdateColour();
            // Starts empty, so in tier 2 only the node-level findings are reported.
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
