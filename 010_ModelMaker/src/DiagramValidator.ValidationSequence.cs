/*
 * Runs a diagram through a fixed sequence of checks and in-place repairs, and gathers the IProblem
 * entries that each step reports into one list. The wait form gets a moving step counter, and
 * WaitForm.CancellationRequested is polled between most steps, so a cancel closes the form and
 * returns what has been gathered plus a RegularError. Some steps end the run as soon as they
 * report anything, others as soon as the list holds a RegularError, and a few ask the user through
 * Messaging unless UIGlobals.SuppressAutoFix is set. Order matters because later checks read what
 * earlier repairs leave behind, and a snapshot of equation nodes is rebuilt after steps that can
 * change the node set. When circular references are found and auto-breaking is on, the shared
 * circularityLoops counter limits how many full passes are repeated through ValidateDiagram.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using Microsoft.Win32;
using NetOffice.ExcelApi;
using UINext;
using UINext.Compatibility;
using FenbeRo;

using Newtonsoft.Json.Linq;
using Microsoft.VisualBasic;
using DataSets;

namespace ModelMaker
{
    ///   <summary>
    ///  Does all the diagram validation/ cleanup/ fixing stuff
    ///  </summary>
    public partial class DiagramValidator : IDiagramValidator
    {
        ///  <summary>
        /// Checks the diagram to see if it's ok. Reports any problems. Some of these can be fixed.
        /// </summary>
        /// <returns>A list of problems</returns>
        private List<IProblem> validateDiagram(IProject Diagram, Object diagramHandler, ModelMakerOptions options, bool ignoreLongTLGNames, bool warnAboutUnusedOrUnallocated, bool fixBlank, bool moveFlagsToTimeSheet, bool exportingComponent, bool autoAddStandardTimeNodes, bool autoBreakCircularity)
        {
            // Both null checks run before the wait form opens, so a null argument throws before
            // any UI is shown or the diagram is changed.
            if (options == null) throw new ArgumentNullException(nameof(options));

            if (Diagram == null) throw new ArgumentNullException(nameof(Diagram));

            // The explicit cast turns a null diagramHandler into a null handler, but a non-null
            // object that does not implement ISchematicReportHandler throws InvalidCastException
            // here.
            var schematicHandler = (ISchematicReportHandler)diagramHandler;
            if (schematicHandler == null)
            {
                // With no schematic handler, the caller's request to add standard time nodes is
                // dropped, because this flag feeds the dontAsk value used at the standard time
                // item step.
                autoAddStandardTimeNodes = false;
            }

            // Time units are read once from the primary time node at the start and are reused by
            // both unit steps near the end; the primary time node is also dereferenced later for
            // its TimeStep.
            var timeUnits = Unit.TimeUnits(Diagram.TimeNode(TimeAxis.Primary));

            List<IProblem> result = new List<IProblem>();

            // The counter only moves forward. Most steps add one and a few add two or three, and
            // the ScenariosForAllInputs and non-export branches add one only when they run, so the
            // final value depends on the options.
            var progress = 0;
            // Every return below closes the wait form first, including the early exits and the
            // final return.
            WaitForm.ShowWaitForm("Starting diagram validation...checking headers...", 0, 30, false, true);
            // A non-empty string from tooManyHeaders becomes a RegularError on the headers group.
            // The run does not stop here, but the first later test for any RegularError in the
            // list ends it.
            var err = tooManyHeaders(Diagram, options);
            if (!string.IsNullOrEmpty(err))
            {
                result.Add(new Problem(Severity.RegularError, Diagram.HeadersGroup, err, null));
            }
            progress++;

            // Each of these cancel checks closes the wait form, appends the same RegularError
            // under "General" and returns the list gathered so far, so callers see the earlier
            // problems as well as the cancel.
            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking time axes...");
            // This step returns a single problem or null, and the required-sections step below
            // returns a list or null; a null from either is skipped rather than added.
            var timeAxesProblem = anySheetsOnAnAxisThatDoesntExist(Diagram);
            if (timeAxesProblem != null)
            {
                result.Add(timeAxesProblem);
            }
            progress++;
            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for required sections...");
            var reqdProblems = modelConstantsEtcExist(Diagram);
            if (reqdProblems != null)
            {
                result.AddRange(reqdProblems);
            }
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for incorrect top level nodes...");
            // These four calls change the top level groups in place and any value they return is
            // discarded, so nothing from them reaches the problem list.
            checkTLGsAreReallyTLGs(Diagram);
            relinkFloatingTLGs(Diagram);
            moveBuiltInTLGsToLeft(Diagram);
            removeDuplicateTLGs(Diagram);
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Removing bad actuals links...");
            removeBadActualsLinks(Diagram);
            // ToList fixes the equation nodes as they stand now. Nodes that later repairs add or
            // remove are not seen through this list until it is rebuilt after the corkscrew and
            // empty-group steps.
            var equationNodes = Diagram.EquationNodes().ToList();
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for duplicated labels...");
            // Any duplicate label problem, whatever its severity, ends the run at once, returning
            // those problems along with whatever came before.
            var dupProblems = duplicateNames(Diagram);
            if (dupProblems.Any())
            {
                result.AddRange(dupProblems);
                WaitForm.CloseWaitForm();
                return result;
            }
            progress++;

            // The financial year input problems are appended without an early exit, but a
            // RegularError among them stops the run at the next severity test.
            result.AddRange(checkFinancialYearInputIfNecessary(Diagram));
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for duplicate reports...");
            result.AddRange(duplicateReportNames(Diagram.Reports));
            // This test looks at the whole list and not just the duplicate report problems, so a
            // RegularError from an earlier step such as the header check also ends the run here.
            if (result.Any(x => x.Severity == Severity.RegularError))
            {
                WaitForm.CloseWaitForm();
                return result;
            }
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for reports with the same name as sheets...");
            result.AddRange(reportNamesSameAsSheets(Diagram));
            if (result.Any(x => x.Severity == Severity.RegularError))
            {
                WaitForm.CloseWaitForm();
                return result;
            }
            progress++;


            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            // The sum of above move and the report line cleanups that follow run one after another
            // with no cancel check between them.
            WaitForm.SetProgressValueAndMessage(progress, "Moving sum of above to unallocated...");
            moveSumOfAboveToUnallocated(Diagram);
            progress++;

            WaitForm.SetProgressValueAndMessage(progress, "Checking for null report lines...");
            removeNullReportLines(Diagram);
            // The same two link scrubs run again in the report-link tidy-up later, after other
            // nodes have been moved and schematic items added.
            scrubDudReportLineLinks(Diagram);
            scrubLinksToNonExistentReports(Diagram);
            moveNullGroupReportLineCalcsToUnallocated(Diagram);


            progress++;
            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for sum of above items calculated on more than one report...");
            // Sum of above problems across several reports are appended without stopping the run.
            result.AddRange(sumOfAboveMultipleReports(Diagram));
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for sum of above items that have formulas...");
            // Both sum of above repairs change the diagram without reporting anything, and no
            // cancel check separates them.
            removeSumOfAboveFormulas(Diagram);
            progress++;

            WaitForm.SetProgressValueAndMessage(progress, "Checking for sum of above items in the optimisation sheet...");
            moveSumOfAboveOutOfInOptimisationSheet(Diagram);
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            // This branch reads the ModelMakerOptions singleton rather than the options parameter.
            // The third argument is true for every layout except OneSheetPerElementKeyDimension,
            // and the names passed are "1", "2" and "3" with "Active Scenario".
            if (ModelMakerOptions.Instance.ScenariosForAllInputs)
            {
                WaitForm.SetProgressValueAndMessage(progress, "Adding scenarios for any inputs that don't have them...");
                Diagram.AddScenariosToInputs(false, false, ModelMakerOptions.Instance.InputSheetLayout != LayoutOption.OneSheetPerElementKeyDimension, new List<string> { "1", "2", "3" }, "Active Scenario");
                progress++;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for array formulas that are not marked as such...");
            // checkForMultiInputValues only changes the diagram, so nothing it finds is added to
            // the problem list.
            checkForMultiInputValues(Diagram);
            progress++;

            WaitForm.SetProgressValueAndMessage(progress, "Checking for reports or sheets with invalid names...");
            // Report names are checked before sheet names, and any RegularError present by this
            // point ends the run before the top level group names are examined.
            result.AddRange(invalidReportNames(Diagram.Reports));
            if (result.Any(x => x.Severity == Severity.RegularError))
            {
                WaitForm.CloseWaitForm();
                return result;
            }

            // With ignoreLongTLGNames set, this call does not check the top level group names.
            if (!ignoreLongTLGNames)
            {
                result.AddRange(invalidSheetNames(Diagram.TopLevelGroups));
            }
            if (result.Any(x => x.Severity == Severity.RegularError))
            {
                result.AddRange(invalidSheetNames(Diagram.TopLevelGroups));
                if (result.Any())
                {
                    WaitForm.CloseWaitForm();
                    return result;
                }
            }

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for reports or sheets that clash with names in the template...");

            // Names are compared against the template book held by the options singleton, so the
            // clashes found depend on which template is set there at the time of the call.
            result.AddRange(sheetNameClashes(Diagram.Reports, Diagram.TopLevelGroups, ModelMakerOptions.Instance.TemplateBook));
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for reports that aren't on the right diagram...");
            // Reports on the wrong diagram are handled in place and are not reported.
            checkReportsOnRightDiagram(Diagram, Diagram.Reports);
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for reports with sum of above but inconsistent array...");
            // The inconsistent array problems here and the repeated-report problems below each end
            // the run if the list then holds a RegularError.
            result.AddRange(sumOfAboveInconsistentArray(Diagram.Reports));
            if (result.Any(x => x.Severity == Severity.RegularError))
            {
                WaitForm.CloseWaitForm();
                return result;
            }

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for reports where a report needs to be created for each element in an array, but some items don't vary by that array...");
            result.AddRange(inconsistentArraysRepeatedReports(Diagram.Reports));
            if (result.Any(x => x.Severity == Severity.RegularError))
            {
                WaitForm.CloseWaitForm();
                return result;
            }
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking all standard time items are in the model...");
            // dontAsk is true when alerts are suppressed but auto-fix is not, or when the caller
            // asked for standard time nodes to be added. For example, SuppressAlerts true with
            // SuppressAutoFix false gives true even when autoAddStandardTimeNodes is false.
            var dontAsk = (UIGlobals.SuppressAlerts && !UIGlobals.SuppressAutoFix) || autoAddStandardTimeNodes;
            var timeItemsProblem = ValidateStandardTimeItems(Diagram, schematicHandler, dontAsk, false);
            if (!string.IsNullOrEmpty(timeItemsProblem))
            {
                // With auto-fix suppressed, the missing time items become a Warning and the run
                // stops, so the later checks never run on a model that lacks them.
                if (UIGlobals.SuppressAutoFix)
                {
                    result.Add(new Problem(Severity.Warning, "Time", timeItemsProblem, null));
                    WaitForm.CloseWaitForm();
                    return result;
                }
                else
                {
                    // Yes adds the items, No reports them and stops, and Cancel stops with an
                    // Error. Any other answer falls through, and validation continues
                    // without adding the items.
                    var ans = Messaging.ShowAlertAllowAlwaysNever(UserMessageType.StandardTimeItemsMissing, timeItemsProblem, Diagram);
                    switch (ans)
                    {
                        case MsgBoxResult.Yes:
                            // The repeat call passes true in the place where the first call passed
                            // dontAsk, and the string it returns is discarded.
                            ValidateStandardTimeItems(Diagram, schematicHandler, true, false);
                            break;
                        case MsgBoxResult.No:
                            result.Add(new Problem(Severity.Warning, "Time", timeItemsProblem, null));
                            WaitForm.CloseWaitForm();
                            return result;
                        case MsgBoxResult.Cancel:
                            result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                            WaitForm.CloseWaitForm();
                            return result;
                    }
                }
            }
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking flags...");
            // Flag sections move to the time sheet only when the caller asks, but the step counter
            // moves either way.
            if (moveFlagsToTimeSheet)
            {
                Diagram.MoveAllFlagSectionsToTimeSheet();
            }
            progress++;

            // When exporting a component, the optimisation move is skipped together with its
            // cancel check, and the counter does not move for it.
            if (!exportingComponent)
            {
                if (WaitForm.CancellationRequested)
                {
                    WaitForm.CloseWaitForm();
                    result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                    return result;
                }
                WaitForm.SetProgressValueAndMessage(progress, "Moving optimisation nodes to the right place...");
                moveAllOptimisationNodesToOptGroup(Diagram);
                progress++;
            }

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for balances with too many flags...");
            // Flag problems are added without stopping, so the constancy and balance steps still
            // run on a model that has them.
            var flagsProblems = checkBalancesForTooManyFlags(Diagram);
            result.AddRange(flagsProblems);

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Working out which calculations are constant...");
            // Constancy is worked out before the initial balance step. It is examined again before
            // the secondary axis check, where useWorkedOutConstancy runs again if
            // WorkedOutConstancy is null or not Available.
            useWorkedOutConstancy(Diagram);
            WaitForm.SetProgressValueAndMessage(progress, "Checking for balances with incorrect/ out of date initial balances...");
            var badBalances = updateInitialBalancesIfNeeded(Diagram);
            result.AddRange(badBalances);
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for flows that should be corkscrews...");
            // The snapshot is rebuilt straight after the corkscrew step, so the orphan and merge
            // steps below are followed by checks that see its changes.
            var flowsProblems = checkForFlowsThatShouldBeCorkscrews(Diagram);
            result.AddRange(flowsProblems);
            equationNodes = Diagram.EquationNodes().ToList();
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for orphan calculations and report links...");

            // These two calls repair the diagram without reporting. checkEverythingVisible
            // receives the result list itself and returns false when the hidden-item check is
            // cancelled.
            checkForOrphanNodes(Diagram);
            checkForReportLinesWithSchematicNodesWithNoParent(Diagram);
            if (!checkEverythingVisible(Diagram, result))
            {
                // This cancel path adds a Warning, not the RegularError that the other cancel
                // paths use.
                result.Add(new Problem(Severity.Warning, "", "You cancelled the check for hidden items."));
                WaitForm.CloseWaitForm();
                return result;
            }

            // autoMergeXAndPos returns problems, which are appended, and the run continues
            // whatever it returns.
            var bad = autoMergeXAndPos(Diagram);
            result.AddRange(bad);
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for secondary placeholders...");
            // The placeholder check runs only for a model that has a secondary time node, no
            // hybrid timeline and DuplicateTimeSheets set; otherwise the whole block is skipped
            // and only the counter moves.
            if (Diagram.TimeNode(TimeAxis.Secondary) != null && Diagram.UseHybridTimeline == false && ModelMakerOptions.DuplicateTimeSheets)
            {
                // Only the first group marked IsTimeAndFlagsGroup is examined. If there is none,
                // the model is reported as missing its time sheet and the run stops.
                var TFG = Diagram.Nodes.OfType<IGroupNode>().Where(x => x.IsTimeAndFlagsGroup);
                if (TFG.Any())
                {
                    var TFG1 = TFG.First();
                    if (TFG1.HasChildren)
                    {
                        // toFix is a deferred query over the group's children, so it is copied
                        // with ToList before the loop; moving nodes while walking the live query
                        // would change the sequence being walked.
                        var toFix = TFG1.ChildrenEqnNodesIncludingSubGroups().Where(x => x.IsPlaceholder);
                        if (toFix.Any())
                        {
                            bool ans;
                            // With auto-fix suppressed, no prompt is shown and the placeholders
                            // are reported as a RegularError. Otherwise only a Yes answer moves
                            // them, and any other answer, Cancel included, takes the error path.
                            if (UIGlobals.SuppressAutoFix)
                            {
                                ans = false;
                            }
                            else
                            {
                                var ansNext = Messaging.ShowAlertAllowAlwaysNever(UserMessageType.PlaceholdersOnTimeSheet, "", Diagram);
                                ans = ansNext == MsgBoxResult.Yes;
                            }
                            if (ans)
                            {
                                foreach (var k in toFix.ToList())
                                {
                                    // Each placeholder goes to the unallocated group, where the
                                    // unallocated check near the end can raise it again.
                                    k.MoveToGroup(Diagram.UnallocatedGroup);

                                }

                            }
                            else
                            {
                                // toFix is evaluated afresh here. Nothing has moved on this path,
                                // so First names one of the placeholders found above.
                                result.Add(new Problem(Severity.RegularError, toFix.First().Name,
                                    "You cannot have placeholders on the Time sheet in a model with two timelines. Please move them to the input or unallocated sheet",
                                    "placeholders"));
                                WaitForm.CloseWaitForm();
                                return result;
                            }

                        }
                    }
                }
                else
                {
                    result.Add(new Problem(Severity.RegularError, "Time sheet", "CalmeTo cannot find the time sheet in your model. It may be damaged.", null));
                    WaitForm.CloseWaitForm();
                    return result;
                }

            }
            progress++;


            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for duplicate dimensions");
            // Duplicate dimensions are handled in place and are not reported.
            checkForDuplicateDimensions(Diagram);
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for calculations on the input sheet...");
            // Whether simple calculations may stay on input sheets comes from the static
            // AllowSimpleCalcsInputs option, not from the options parameter.
            moveCalcsOutOfInputs(Diagram, ModelMakerOptions.AllowSimpleCalcsInputs);
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for table inputs with the wrong dimensions...");
            // The table, function and copy/paste checks that follow each append their problems
            // without stopping the run.
            result.AddRange(tableSectionsWithWrongDimensions(Diagram));
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for variances between Calmeto and Excel...");
            result.AddRange(varyingFunctions(Diagram));
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for copy/ paste blocks with different dimensions...");
            result.AddRange(checkCopyPasteBlocksHaveSameDimensionsAndNoOfVars(Diagram));
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Updating counterflow arrows...");
            // Counterflow arrows are updated after the dimension, input and table steps above and
            // before the report links are tidied.
            updateAllCounterflows(Diagram);
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Tidying up links to reports...");
            // Dud links and links to missing reports are removed first. Missing schematic items
            // are then added and reported, their links back to report lines are checked, and
            // report lines that still lack a schematic item are removed last.
            scrubDudReportLineLinks(Diagram);
            scrubLinksToNonExistentReports(Diagram);
            result.AddRange(addMissingSchematicItems(Diagram));
            checkSchematicItemsPointBackToReportLines(Diagram);
            scrubReportLinesWithNoSchematic(Diagram);
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Removing leading or trailing spaces in names...");
            // A non-null return is the name given to the RegularError below, which reports items
            // whose names differ only by leading or trailing spaces; the result list is passed in
            // as well.
            var ogn = removeLeadingTrailingWhiteSpaceInNames(Diagram, result);
            if (ogn != null)
            {
                result.Add(new Problem(Severity.RegularError, ogn, "The model has some items with names that are the same except for leading or trailing spaces"));
                WaitForm.CloseWaitForm();
                return result;
            }
            progress++;

            // A false return throws away every problem gathered so far and returns a new list that
            // holds only the cancel RegularError, unlike the other cancel paths, which keep the
            // list.
            if (!askToDeleteEmptyGroupsAndSections(Diagram, result))
            {
                WaitForm.CloseWaitForm();
                return new List<IProblem>() { new Problem(Severity.RegularError, "General", "You pressed cancel", null) };
            }
            // The snapshot is rebuilt after empty groups and sections may have been deleted. It is
            // not rebuilt again, so every later step that takes equationNodes sees this version.
            equationNodes = Diagram.EquationNodes().ToList();
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for duplicated labels...");
            // Labels are checked again after the moves, merges and deletions above. This time
            // duplicates do not stop the run, and group names are checked alongside them.
            result.AddRange(duplicateNames(Diagram));
            result.AddRange(duplicateGroupNames(Diagram.Nodes.OfType<IGroupNode>().ToList()));
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }




            WaitForm.SetProgressValueAndMessage(progress, "Checking for reports which are on a more detailed time basis than the model...");
            // Reports are corrected against the primary axis time step, and this call needs the
            // primary time node to exist.
            correctReportsWithTooGranularTimeBase(Diagram.Reports, Diagram.TimeNode(TimeAxis.Primary).TimeStep);
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for sub-totals that add balances and non-balances...");
            result.AddRange(checkForSumOfBalancesAndNonBalances(Diagram.Reports));
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Refreshing inflows/ outflows cache...");
            // InFlows and OutFlows are cleared on every stock node after the link and node changes
            // above, and ToList fixes the set of stock nodes before the loop.
            foreach (var cen in Diagram.Nodes.OfType<IStockNode>().ToList())
            {
                cen.InFlows = null;
                cen.OutFlows = null;
            }
            progress++;


            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Removing dead links");
            // Dead links are removed before duplicate links, so links to missing items are gone
            // before duplicates are looked for.
            removeDeadLinks(Diagram);
            removeDuplicateLinks(Diagram);
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking that the equations are consistent with the diagram...");
            // The equation consistency check runs on the snapshot taken after the empty-group
            // deletion.
            result.AddRange(InconsistentEquations(equationNodes));
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }


            WaitForm.SetProgressValueAndMessage(progress, "Checking for unused items...");
            // With warnAboutUnusedOrUnallocated off, no unused warnings are raised. Otherwise each
            // node in the snapshot that fails testUsedOrReportLineOrHeaderOrCheck gets a Warning
            // tagged "unused".
            if (warnAboutUnusedOrUnallocated)
            {
                foreach (var x in equationNodes)
                {
                    if (!testUsedOrReportLineOrHeaderOrCheck(x, Diagram))
                    {
                        result.Add(new Problem(Severity.Warning, x, x.Name + " is not used in the model", "unused"));
                    }
                }
            }

            progress++;


            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for references to opening balances of placeholders");
            result.AddRange(tryToFixRefsToOpeningBalancesOfPlaceholders(equationNodes));
            progress++;

            WaitForm.SetProgressValue(progress);
            // A false result adds a Warning that is attached to the standard financial year
            // function node found through FindStandardNode.
            if (!financialYearEndMonthValid(Diagram))
            {
                result.Add(new Problem(Severity.Warning, Diagram.FindStandardNode(StandardNameEnum.FinancialYearFunction, true, false), "Since you have report(s) on a financial year basis, the financial year end month must be the last month in one of the model periods"));
            }
            progress += 2;



            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for multiple timelines...");

            // The periodicity comparison runs only when the model has two timelines and alerts are
            // not suppressed. A model with one timeline takes the branch below, which clears the
            // non-primary input flag on all equation nodes.
            if (Diagram.HasMultipleTimelines)
            {
                // For example, if both axes report the same TimeStep, one Warning is added and the
                // run goes on.
                if (!UIGlobals.SuppressAlerts && Diagram.TimeNode(TimeAxis.Primary).TimeStep == Diagram.TimeNode(TimeAxis.Secondary).TimeStep)
                {
                    result.Add(new Problem(Severity.Warning, "Time", "The model has two timelines, but they both have the same periodicity. Either remove one timeline, or change one timeline to a different periodicity."));
                }

            }
            else
            {
                // badNodes is a deferred Where over NonPrimaryInput, so it is copied with ToList
                // before the flags are cleared; clearing the flag removes a node from the query's
                // own result while the query is being walked.
                var badNodes = Diagram.EquationNodes().Where(x => x.NonPrimaryInput);
                if (badNodes.Any())
                {
                    foreach (var k in badNodes.ToList())
                    {
                        k.NonPrimaryInput = false;
                    }
                }
            }

            // The counter moves by two here and after the secondary axis check, and by three in
            // total after the secondary report check.
            progress += 2;


            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            // Constancy from the earlier step is reused when it is present and Available.
            // Otherwise useWorkedOutConstancy runs again before WorkedOutConstancy is passed to
            // the secondary axis check and, later, to the table input check.
            if (WorkedOutConstancy == null || !WorkedOutConstancy.Available)
            {
                WaitForm.SetProgressValueAndMessage(progress, "Working out which calculations are constant...");
                useWorkedOutConstancy(Diagram);
            }
            WaitForm.SetProgressValueAndMessage(progress, "Checking for calculations on the secondary axis that refer to the primary axis...");
            // A null or empty result skips both calls. Otherwise createOrMoveToSecondaryInputs is
            // called with the list first, and warningsAboutSecondaryRefsToPrimary then builds
            // problems from the same list.
            var badSecondaryRefs = secondaryVarsReferToPrimary(Diagram, WorkedOutConstancy);
            if (badSecondaryRefs != null && badSecondaryRefs.Any())
            {
                createOrMoveToSecondaryInputs(Diagram, badSecondaryRefs);
                result.AddRange(warningsAboutSecondaryRefsToPrimary(badSecondaryRefs));
            }
            progress += 2;


            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for secondary items used on reports...");
            // A null result is skipped, and this check never stops the run.
            var probs = secondariesOnReport(Diagram);
            if (probs != null)
            {
                result.AddRange(probs);
            }

            progress++;
            progress += 2;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking units...");
            // CheckUnitsValid works on the snapshot, using the time units read at the start, and
            // invalidUnits then reports against the whole diagram.
            CheckUnitsValid(equationNodes, timeUnits);
            result.AddRange(invalidUnits(Diagram));
            // Blank units are examined only when fixBlank is set. With auto-fix suppressed, each
            // node without units gets a RegularError, built-in time nodes excepted; if the only
            // nodes without units are built-in time nodes, nothing is added.
            if (fixBlank)
            {
                if (equationNodes.Where(x => x.Units == null).Any())
                {
                    if (UIGlobals.SuppressAutoFix)
                    {
                        foreach (var equationNode in equationNodes.Where(x => x.Units == null && !x.IsBuiltInTimeNode))
                        {
                            result.Add(new Problem(Severity.RegularError, equationNode, equationNode.Name + " has no units set", "units"));
                        }
                    }
                    else
                    {
                        var ansNext = Messaging.ShowAlertAllowAlwaysNever(UserMessageType.SetMissingUnits, "", Diagram);

                        // No leaves the units blank and goes on, Yes fills them through
                        // fixAllBlankUnits using the time units read at the start, and Cancel
                        // stops the run. Any other answer also goes on without filling them.
                        switch (ansNext)
                        {
                            case MsgBoxResult.No:
                                break;
                            case MsgBoxResult.Yes:
                                fixAllBlankUnits(Diagram, equationNodes, timeUnits);
                                break;
                            case MsgBoxResult.Cancel:
                                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                                WaitForm.CloseWaitForm();
                                return result;
                        }
                    }

                }
            }
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking balances don't have self references in the BEG function...");
            // The BEG self-reference step runs here and once more after the corkscrew BEG check
            // below, and neither run reports problems.
            checkForSelfRegInBEG(equationNodes);
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking non-balances don't refer to opening values...");
            result.AddRange(checkForItemsThatUseBegButArentBalances(equationNodes));
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking corkscrews refer to opening values...");
            result.AddRange(checkForBalancesThatDontUseBEG(Diagram));

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking balances don't have self references in the BEG function...");
            checkForSelfRegInBEG(equationNodes);
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for BEG functions that are applied to non-balances...");
            // Problems from BEG applied to non-balances are appended without stopping the run.
            result.AddRange(checkForBEGAppliedToNonBalances(Diagram));
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for balances on Time sheet...");
            // Any balance found on the time sheet ends the run with those problems, whatever their
            // severity.
            var timeSheetProblems = checkTimeSheetForBalances(Diagram);
            if (timeSheetProblems.Any())
            {
                result.AddRange(timeSheetProblems);
                WaitForm.CloseWaitForm();
                return result;
            }
            progress++;


            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for non standard balance formulas...");
            // Only stock nodes that are not placeholders and have NonStandardBalanceFormula set
            // are passed on to be warned about.
            var nonStandardBalanceFormulaNodes = Diagram.Nodes.OfType<IStockNode>().Where(x => !x.IsPlaceholder && x.NonStandardBalanceFormula);
            if (nonStandardBalanceFormulaNodes.Any())
            {
                result.AddRange(warnAboutNonStandardFormulas(nonStandardBalanceFormulaNodes, Diagram));
            }

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking unallocated list...");
            if (warnAboutUnusedOrUnallocated)
            {
                // Only the first unallocated group is examined, and only when it has visible
                // children.
                var unallocated = Diagram.Nodes.OfType<IGroupNode>().Where(x => x.IsUnallocatedGroup).ToList();
                if (unallocated != null)
                    if (unallocated.Count != 0)
                    {
                        if (hasVisibleChildren(unallocated.First()))
                        {
                            // With auto-fix suppressed, the leftover items become a RegularError
                            // but the run goes on. Otherwise the wait form is hidden while the
                            // alert shows and is made visible again on both paths.
                            if (UIGlobals.SuppressAutoFix)
                            {
                                result.Add(new Problem(Severity.RegularError, unallocated.FirstOrDefault(), "Unallocated",
                                    "There are still some items in the unallocated group.", "style"));
                            }
                            else
                            {
                                WaitForm.SetWaitFormVisible(false);
                                // Only Cancel stops the run here; any other answer accepts the
                                // items left in the unallocated group.
                                if (Messaging.ShowAlertAllowHideAlways(UserMessageType.ItemsOnUnallocated, "", Diagram) == MsgBoxResult.Cancel)
                                {
                                    result.Add(new Problem(Severity.RegularError, unallocated.FirstOrDefault(), "Unallocated",
                                        "There are still some items in the unallocated group.", "style"));
                                    WaitForm.SetWaitFormVisible(true);
                                    WaitForm.CloseWaitForm();
                                    return result;
                                }
                                WaitForm.SetWaitFormVisible(true);
                            }

                        }
                    }
            }

            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for table inputs that aren't constant...");
            // The table input check takes the same WorkedOutConstancy value as the secondary axis
            // check.
            result.AddRange(tableInputsThatArentConstant(Diagram, WorkedOutConstancy));
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking alerts and checks...");
            result.AddRange(checkAlertInWrongPlace(Diagram));
            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Checking for circular references...");
            // cRefsFound starts empty, so if the detector throws, the error is sent through
            // Telemetry, the user is alerted, and the run carries on as if no circular references
            // were found.
            List<IProblem> cRefsFound = new List<IProblem>();

            try
            {
                // The third argument is always true here, and autoBreakCircularity is passed
                // through as given.
                cRefsFound = CircularRefsFound(equationNodes, schematicHandler, true, autoBreakCircularity);
            }
            catch (Exception e)
            {
                Telemetry.SubmitIssue("Problem with circular reference detector", null);
                Telemetry.ReportException(e, null, false);
                Messaging.ShowAlert("There was a problem with the circular reference analyser. We recommend you save, close and then re-open your model. If the problem persists please contact Calmeto support support@modelling.example");
            }

            progress++;

            if (WaitForm.CancellationRequested)
            {
                WaitForm.CloseWaitForm();
                result.Add(new Problem(Severity.RegularError, "General", "You pressed cancel", null));
                return result;
            }

            WaitForm.SetProgressValueAndMessage(progress, "Refreshing node colours...");
            // Colours are refreshed from a fresh EquationNodes call rather than from the snapshot,
            // so nodes added since the snapshot was taken are included.
            updateAllNodeColours(Diagram.EquationNodes());

            Telemetry.SubmitLog("Finished diagram validation");
            WaitForm.CloseWaitForm();

            // When circular references are found, only those problems are returned, and everything
            // else gathered in this run is dropped.
            if (cRefsFound.Any())
            {
                // With auto-breaking on, passes repeat until circularityLoops reaches
                // circularityMaxLoops. For example, with a limit of 2, the first two passes that
                // still find loops retry and the third returns cRefsFound. The counter is shared
                // across calls and is set back to zero only by a pass that finds none.
                if ((autoBreakCircularity && (circularityLoops < circularityMaxLoops)))
                {
                    // The calling thread sleeps for 5000 milliseconds before the next pass, with
                    // the wait form already closed.
                    System.Threading.Thread.Sleep(5000);
                    circularityLoops += 1;
                    // The rerun goes through ValidateDiagram with the same arguments, and its
                    // result becomes the result of this call.
                    return ValidateDiagram(Diagram, diagramHandler, options, ignoreLongTLGNames, warnAboutUnusedOrUnallocated, fixBlank, moveFlagsToTimeSheet, exportingComponent, autoAddStandardTimeNodes, autoBreakCircularity);
                }
                else
                {
                    return cRefsFound;
                }
            }
            else
            {
                // Resetting the counter here gives the next validation the full number of retries.
                circularityLoops = 0;
                return result;
            }
        }
    }


}
