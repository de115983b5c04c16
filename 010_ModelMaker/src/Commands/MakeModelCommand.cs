/*
 * Builds a financial model from a blueprint and, in most paths, sends it to Excel. Execute picks
 * one of two createModelFromBluePrint overloads. The IModelBlueprint path loads a base model,
 * imports module files, fills known input nodes and then does what the blueprint's DesiredAction
 * asks. The IModelBlueprintv2 path creates revenue, cost and subtotal groups and turns each line
 * item into a node, either plain or merged with an imported build-service component. It then
 * builds report sheets, applies scenarios, actuals, custom setup and colours, sends the model to
 * Excel and tidies the workbook. The v2 steps share state through _lineItemToNodeMap, which
 * addLineItems fills and addOutputs reads, so line items must be added before outputs; both paths
 * change global settings on UIGlobals and ModelMakerOptions.
 */
using ExcelManager;
using FenbeRo;
using NetOffice.ExcelApi;
using NetOffice.ExcelApi.Enums;
using OpenboxBusinessLogic.extensions;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Application = NetOffice.ExcelApi.Application;

namespace ModelMaker.Commands
{
    /// <summary>
    /// Turns a blueprint object into a model; after Execute returns, results are read from
    /// ExcelFile or ValidationResults.
    /// </summary>
    public class MakeModelCommand : CommandWPF
    {
        /// <summary>
        /// Excel application handed to MainScreenFactory for every build this command runs.
        /// </summary>
        private readonly Application xl;
        /// <summary>
        /// Sub-folder of ModelMakerOptions.LibraryLocation where importComponent looks for the file
        /// named by LineItem.ComponentToUse.
        /// </summary>
        private const string BuildServiceComponentsFolder = "BuildServiceComponents";
		/// <summary>
		/// Maps each LineItemID to the node built for it. addLineItems fills it, addOutputs reads
		/// it, and each v2 build clears it first so one command instance can build more than once.
		/// </summary>
		private readonly Dictionary<string, IEquationNode> _lineItemToNodeMap;
        private const string nameForHeaders = "NameForHeaders";

        /// <summary>
        /// Only stores the Excel application; no model is built until Execute runs.
        /// </summary>
        public MakeModelCommand(Application ExcelApp)
        {
            this.xl = ExcelApp;
            this._lineItemToNodeMap = new Dictionary<string, IEquationNode>();
        }


        /// <summary>
        /// Accepts either blueprint type. IModelBlueprint is tested first, so an object that
        /// implements both interfaces takes the older path. Any other object throws
        /// ArgumentException, and null throws ArgumentNullException.
        /// </summary>
        public override void Execute(object parameter)
        {
            if (parameter == null)
                throw new ArgumentNullException(nameof(parameter));

            var bp = parameter as IModelBlueprint;
            if (bp == null)
            {
                var bev2 = parameter as IModelBlueprintv2;
                if (bev2 == null) throw new ArgumentException("could not find the blueprint for the model");
                createModelFromBluePrint(xl, bev2);
                return;
            }

            this.createModelFromBluePrint(xl, bp);
        }

        /// <summary>
        /// Workbook returned by cmdSendToExcel. It stays null when no build has sent a model to
        /// Excel, and the send itself may also return null.
        /// </summary>
        public Workbook ExcelFile { get; private set; }
        /// <summary>
        /// Problems reported by preview or validation in the older blueprint path; the v2 path does
        /// not set it.
        /// </summary>
        public List<IProblem> ValidationResults { get; private set; }

        /// <summary>
        /// Period count is 12 × Int(months / 12 + 1). Example: 30 months gives Int(2.5 + 1) = 3, so
        /// 36 periods; 24 months gives Int(3) = 3, also 36; 0 months gives 12.
        /// </summary>
        private static ITimeNode getSecondaryTimeNode(int constructionMonths, DateTime startDate)
        {
            return new TimeNode
            {
                NumberOfPeriods = (int)(12d * Microsoft.VisualBasic.Conversion.Int(Microsoft.VisualBasic.Conversion.Int(constructionMonths) / 12d + 1d)),
                StartDate = startDate,
                Axis = TimeAxis.Secondary,
                TimeStep = timeStep.Year
            };
        }

        /// <summary>
        /// Layout family for v2 builds, chosen by determineClientFormat from the format template
        /// name; every switch over it throws for any other value.
        /// </summary>
        private enum clientFormatting
        {
            demo,
            LORVOTRO
        }

        /// <summary>
        /// Steps run in a fixed order, because each one relies on the groups and nodes the steps
        /// before it made: base model and time axis, groups and options, line items, outputs,
        /// scenarios, actuals, layout tidying, custom setup, colours, then the Excel output and
        /// workbook finishing.
        /// </summary>
        private void createModelFromBluePrint(Application xl, IModelBlueprintv2 bp)
        {
            // The map must start empty because addLineItems uses Add, which throws on a LineItemID
            // that is already present.
            _lineItemToNodeMap.Clear();

            // Saved so the finally block can restore both globals whether or not the build
            // succeeds.
            var originalSuppressAlertsState = UIGlobals.SuppressAlerts;

            var originalExcelTemplateLocation = ModelMakerOptions.ExcelTemplateLocation;

            clientFormatting clientFormat = determineClientFormat(bp);

            // Runs before the try block, so a rejected blueprint leaves the alert flag and
            // template location untouched.
            if (hasDuplicateLineItemNames(bp))
            {
                throw new InvalidOperationException("Duplicate line item names");
            }

            try
            {
                // Alerts stay off for the whole build; activateFirstSheetInModel reads this flag
                // and so stays silent on its COMException path here.
                UIGlobals.SuppressAlerts = true;

                // Drops any existing main screen before a new service provider and screen are
                // made. The base model file is found through addLibraryPathIfNeeded with the .obz
                // extension.
                MainScreenFactory.ForceDropExistingInstance();
                AppContainer.InitApplicationServiceProvider(true);
                var screen = MainScreenFactory.NewScreen(xl,
                    addLibraryPathIfNeeded(bp.SetupParameters.BaseModelFile, ".obz"), false, true);

                screen.Visible = false;

                IProject project = screen.Project;

                // The base model's primary axis takes the blueprint's step and period count here.
                // Its start date is set only after the client-format switch, from
                // determineBestStartDate.
                ITimeNode timeNode = project.TimeNode(TimeAxis.Primary);
                timeNode.TimeStep = bp.SetupParameters.TimePeriod;
                timeNode.NumberOfPeriods = bp.SetupParameters.NumberOfTimePeriods;


                // Set only for LORVOTRO when no usable LastActualsDate is given;
                // addActualsIfNeeded then adds actuals that end at the model start date.
                DateTime? lastActualsHack = null;
                double? outputLayoutZoomLevel = null;

                switch (clientFormat)
                {
                    case clientFormatting.LORVOTRO:
                        //This assumes add-actuals, when actuals are off, end up at the same place

                        if (getLastActualsDateIfSpecified(bp, project) == null)
                        {  //do this if adding actuals later 
                            lastActualsHack = bp.SetupParameters.ModelStartDate;
                        }

                        outputLayoutZoomLevel = 85;

                        // Queued here but acted on by processCustomSetup near the end of the
                        // build; the ?. skips every entry when CustomSetup is null. Entry 5,
                        // PriceUnitsScaling, is read by addLineItems through
                        // GetCustomParameterSwitchIfExists.
                        bp.SetupParameters.CustomSetup?.CustomSetupList.Add(new CustomSetupParameter(1,
                            "SetGroupDisplayName", new KeyValuePair<string, string>("Time.Headers", "Time Setup")));
                        bp.SetupParameters.CustomSetup?.CustomSetupList.Add(new CustomSetupParameter(2, 
                            "SetGroupDisplayName",
                            new KeyValuePair<string, string>("Inputs.Actuals", "Historics")));
                        bp.SetupParameters.CustomSetup?.CustomSetupList.Add(new CustomSetupParameter(3, "BlankLineAfterRowTotals", true));
                        bp.SetupParameters.CustomSetup?.CustomSetupList.Add(new CustomSetupParameter(4, "StripTrailingScenario", true));
                        bp.SetupParameters.CustomSetup?.CustomSetupList.Add(new CustomSetupParameter(5, "PriceUnitsScaling", true));

                        break;

                    // demo queues only the two group display names, so price unit scaling, blank
                    // lines after totals and trailing scenario stripping keep their existing
                    // settings.
                    case clientFormatting.demo:
                        outputLayoutZoomLevel = 85;

                        bp.SetupParameters.CustomSetup?.CustomSetupList.Add(new CustomSetupParameter(1,
                            "SetGroupDisplayName", new KeyValuePair<string, string>("Time.Headers", "Time Setup")));
                        bp.SetupParameters.CustomSetup?.CustomSetupList.Add(new CustomSetupParameter(2, 
                            "SetGroupDisplayName",
                            new KeyValuePair<string, string>("Inputs.Actuals", "Historics")));

                        break;

                    default:
                        throw new InvalidOperationException("Unknown client format: " + clientFormat);
                }


                // The start date may be pulled earlier by TransactionDate or LastActualsDate
                // custom parameters.
                timeNode.StartDate = determineBestStartDate(bp);
                timeNode.Axis = TimeAxis.Primary;

                // Any secondary axis from the base model is removed, so a v2 model keeps only its
                // primary axis.
                ITimeNode monthlyTimeNodeMaybeToGo = project.TimeNode(TimeAxis.Secondary);
                if (monthlyTimeNodeMaybeToGo != null)
                    project.Nodes.Remove(monthlyTimeNodeMaybeToGo);

                // Example: currency "GBP" with scale "m" gives the unit "GBP m".
                project.DefaultUnit = makeUnitFromSetupParams(bp.SetupParameters);

                // Three top-level groups receive the line items. Each plain item gets a subgroup
                // under Revenue or Costs, and component groups whose output is styled as a total
                // go to Subtotals.
                IGroupNode revenueItemsGroup = project.NodeFactory.GroupNode(project);
                revenueItemsGroup.Name = "Revenue";
                project.TopLevelNodes.Add(revenueItemsGroup);

                IGroupNode costItemsGroup = project.NodeFactory.GroupNode(project);
                project.TopLevelNodes.Add(costItemsGroup);
                costItemsGroup.Name = "Costs";

                IGroupNode subTotalsGroup = project.NodeFactory.GroupNode(project);
                project.TopLevelNodes.Add(subTotalsGroup);
                subTotalsGroup.Name = "Subtotals";


                // Sets the layout options. The finally block does not restore these
                // ModelMakerOptions values, so they carry over to later builds in the same
                // process.
                switch (clientFormat)
                {
                    case clientFormatting.demo:
                       ModelMakerOptions.Instance.HideUnusedColumns = true;
                       ModelMakerOptions.Instance.HideUnusedRows = true;
                       ModelMakerOptions.Instance.GroupSections = true;
                       ModelMakerOptions.MaximumGroupingDepth = 2;

                       ModelMakerOptions.Instance.InputSheetLayout = LayoutOption.OneSheet;
                       ModelMakerOptions.Instance.ApplyFASTImportFormatToReports = false;

                       break;

                    case clientFormatting.LORVOTRO:
                        project.FactorsGroup.DisplayName = "Setup";
                        project.FactorsGroup.CollapsedByDefault = true;

                        ModelMakerOptions.Instance.GroupSections = true;
                        ModelMakerOptions.MaximumGroupingDepth = 3;

                        ModelMakerOptions.ContentsOffset = 1;
                        ModelMakerOptions.Instance.InputSheetLayout = LayoutOption.OneSheetPerGroup;
                        ModelMakerOptions.Instance.ApplyFASTImportFormatToReports = true;

                        // When no scenario list is given, LORVOTRO gets three default cases and
                        // turns on scenario application, which the check after addOutputs then
                        // acts on.
                        var scenarios = bp.SetupParameters.ScenarioList;
                        if (scenarios == null || !scenarios.Any())
                        {
                            bp.SetupParameters.ScenarioList = new List<string> { "Lender Case", "Base Case", "Downside Case" };
                            bp.SetupParameters.ApplyScenariosToAllInputsExceptActualsAndDates = true;
                        }

                        ModelMakerOptions.Instance.HideUnusedColumns = false;
                        ModelMakerOptions.Instance.HideUnusedRows = false;
                        break;

                    default:
                        throw new InvalidOperationException("Unknown client format: " + clientFormat);
                }


                //Add revenue and cost line items to the project
                addLineItems(project, bp, revenueItemsGroup, costItemsGroup, subTotalsGroup);


                // Must follow addLineItems, because it looks up every output line item in
                // _lineItemToNodeMap.
                addOutputs(project, bp, clientFormat);

                if (bp.SetupParameters.ApplyScenariosToAllInputsExceptActualsAndDates)
                {
                    applyScenariosToAllInputsAndPlaceholdersExceptDatesAndFlags(project, bp, clientFormat);
                }

                // Stops the build before actuals or Excel output when equations are inconsistent;
                // only the first problem's message is reported.
                List<IProblem> inconsistentEquationProblems =
                    DiagramValidator.InconsistentEquations(Project.EquationNodes().ToList());
                if (inconsistentEquationProblems.Any())
                {
                    throw new InvalidOperationException("Inconsistent equations found in the model, including: " +
                                                        inconsistentEquationProblems.First().Message);
                }

                // Receives the LORVOTRO fallback date; for demo the fallback is always null, so
                // actuals come only from a LastActualsDate parameter.
                addActualsIfNeeded(project, bp, lastActualsHack);

                IGroupNode actualsGroup = project.ActualsHelper?.ActualsGroup;

                // Placeholders move to inputs first. Then any actuals group moves under inputs.
                // Only after that are the remaining inputs sorted into Forecast, with the
                // constants group re-placed at the end.
                screen.cmdMoveAllPlaceholdersToInputs(null, true);

                actualsGroup?.MoveToGroup(project.InputsGroup);

                moveInputsNotInActualsOrConstantsToForecast(Project.InputsGroup);

                makeSureConstantsGroupIsLastInInputs(Project.InputsGroup);

                // Runs over a snapshot list of all equation nodes, taken after the layout steps
                // above.
                new DefaultUnitsCommand().Execute(project.EquationNodes().ToList());

                // Applies the queued display names and report options, including the entries the
                // client-format switch added.
                processCustomSetup(screen.Project, bp.SetupParameters.CustomSetup);

                // The template location is set from the blueprint for this build and put back in
                // finally; setGroupColours reads its palette from the template book.
                ModelMakerOptions.ExcelTemplateLocation = Path.Combine(ModelMakerOptions.LibraryLocation,
                    bp.SetupParameters.FormatTemplate);

                setGroupColours(screen.Project, ModelMakerOptions.Instance.TemplateBook);

                // Circularity breaking stays off unless the first AutoBreakCircularity entry says
                // otherwise. Its value must be a boxed bool or the cast throws.
                bool autoBreakCircs = false;
                if (bp.SetupParameters != null && bp.SetupParameters.CustomSetup != null)
                {
                    if (bp.SetupParameters.CustomSetup.CustomSetupList.Any(x => x.ParameterName == "AutoBreakCircularity"))
                    {
                        autoBreakCircs = (bool) bp.SetupParameters.CustomSetup.CustomSetupList
                            .Where(x => x.ParameterName == "AutoBreakCircularity").First().ParameterValue;
                    }
                    else
                    {
                        autoBreakCircs = false;
                    }
                }

                // Third argument carries the circularity choice; the first two are fixed for this
                // path.
                ExcelFile = screen.cmdSendToExcel(true, false, autoBreakCircs);


                // A null workbook skips zoom, the company name, sheet selection, calculation
                // settings and saving.
                if (ExcelFile != null)
                {
                    if (outputLayoutZoomLevel.HasValue)
                    {
                        var zoom = outputLayoutZoomLevel.Value;

                        ExcelMaker.SetZoomLevel(ExcelFile, zoom);
                    }

                    tryPopulateCompanyName(ExcelFile, bp);
                    this.selectA1AllSheets(ExcelFile);

                    activateFirstSheetInModel(ExcelFile);


                    // LORVOTRO workbooks are left in semi-automatic calculation with iteration
                    // off; tryExcelAction ignores any failure here.
                    if (clientFormat == clientFormatting.LORVOTRO)
                    {
                        ExcelTrier.tryExcelAction(() =>
                        {
                            (ExcelFile.Application).Calculation = XlCalculation.xlCalculationSemiautomatic;
                            (ExcelFile.Application).Iteration = false;
                        }, false, false);
                    }


                    // Saves only when the steps above left unsaved changes.
                    if (!ExcelFile.Saved)
                        ExcelFile.Save();
                }
            }
            finally
            {
                // ContentsOffset goes back to 0 rather than to a saved value, while template
                // location and alerts return to their values from before the build. This runs even
                // when a step throws.
                ModelMakerOptions.ExcelTemplateLocation = originalExcelTemplateLocation;
                ModelMakerOptions.ContentsOffset = 0;
                UIGlobals.SuppressAlerts = originalSuppressAlertsState;
            }
        }

        /// <summary>
        /// Puts the selection on A1 of every sheet. Each sheet is tried on its own, so one failure
        /// does not stop the rest; a null sheet collection does nothing.
        /// </summary>
        private void selectA1AllSheets(Workbook excelFile)
        {
            var worksheets = ExcelTrier.tryGetworksheets(excelFile, false);
            if (worksheets == null) return;
            foreach (var obj in worksheets)
            {
                var ws = (Worksheet) obj;
                ExcelTrier.tryExcelAction(() =>
                {
                    ws.Range("A1").Select();
                }, false, false);
            }
        }

        /// <summary>
        /// Selects the second sheet and then the first, ending with the first sheet selected and
        /// active; both must exist as worksheets or nothing changes. A COMException is taken as a
        /// lost link to Excel and reported only when alerts are not suppressed.
        /// </summary>
        private static void activateFirstSheetInModel(Workbook xlModel)
        {
            if (xlModel != null)
            {
                try
                {
                    Worksheet first = xlModel.Worksheets[1] as Worksheet;
                    Worksheet second = xlModel.Worksheets[2] as Worksheet;

                    if (first != null && second != null)
                    {
                        second.Select();
                        first.Select();
                        first.Activate();
                    }
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    if (!UIGlobals.SuppressAlerts)
                    {
                        Messaging.ShowAlert(
                            "Model built/ updated, but Openbox's link to Excel appears to have been lost. We recommend you save your work, close and reopen Excel");
                    }
                }
            }
        }

        /// <summary>
        /// Labels are upper-cased and trimmed before grouping, so " Sales" and "SALES" count as
        /// duplicates; a null or empty list passes.
        /// </summary>
        private bool hasDuplicateLineItemNames(IModelBlueprintv2 bp)
        {
            List<LineItem> lineItems = bp.LineItems;
            if (lineItems == null || !lineItems.Any()) return false;

            return lineItems.GroupBy(x => x.Label.ToUpperInvariant().Trim()).Where(x => x.Count() > 1).Any();
        }

        private clientFormatting determineClientFormat(IModelBlueprintv2 bp)
        {
            // Any template name starting with LORVOTRO, in any letter case, picks that layout.
            // Every other name uses demo.
            if (bp.SetupParameters.FormatTemplate.ToUpperInvariant().StartsWith("LORVOTRO")) return clientFormatting.LORVOTRO;

            return clientFormatting.demo;
        }

        /// <summary>
        /// Writes the blueprint Name into the cell behind the workbook name CompanyName; does
        /// nothing when the name or its range cannot be found.
        /// </summary>
        private void tryPopulateCompanyName(Workbook excelFile, IModelBlueprintv2 bp)
        {
            Name companyNameName = ExcelTrier.tryGetName(ExcelFile, "CompanyName");
            if (companyNameName == null) return;

            Range companyName = ExcelTrier.TryGetRange(() => companyNameName.RefersToRange, false, false);

            if (companyName == null) return;
            ExcelTrier.tryExcelAction(() => companyName.Value = bp.SetupParameters.Name, false, false);
        }

        /// <summary>
        /// Moves the constants group back into its own parent without an index, unlike the index 0
        /// used for Forecast, so it is re-added in the default position; inputs without such a
        /// group are left alone.
        /// </summary>
        private void makeSureConstantsGroupIsLastInInputs(IGroupNode inputsGroup)
        {
            var constantsGroup = inputsGroup.Children.
                OfType<IGroupNode>().
                FirstOrDefault(x => x.IsModelConstantsGroup);
            if (constantsGroup != null)
            {
                constantsGroup.MoveToGroup(inputsGroup);
            }
        }

        /// <summary>
        /// "NO SCALING", in any letter case, yields the currency alone; any other scale is joined
        /// to the currency by a space.
        /// </summary>
        private IUnit makeUnitFromSetupParams(SetupParameters setupParameters)
        {
            string currency = setupParameters.Currency;
            string scale = setupParameters.StandardMonetaryScale;

            if (scale.ToUpperInvariant() == "NO SCALING") return new Unit(currency);

            return new Unit(String.Join(" ", new[] {currency, scale}));
        }

        /// <summary>
        /// Starts from ModelStartDate and lets TransactionDate and then LastActualsDate each move
        /// it earlier; only the first entry of each name counts.
        /// </summary>
        private DateTime determineBestStartDate(IModelBlueprintv2 bp)
        {
            DateTime startDate = bp.SetupParameters.ModelStartDate;

            List<CustomSetupParameter> customSetupParameters = bp.SetupParameters.CustomSetup?.CustomSetupList;
            if (customSetupParameters != null && customSetupParameters.Any())
            {
                startDate = ensureAtLeastBeginningOfPreviousYear(startDate,
                    customSetupParameters.Where(x => x.ParameterName == "TransactionDate").FirstOrDefault());

                startDate = ensureAtLeastBeginningOfPreviousYear(startDate,
                    customSetupParameters.Where(x => x.ParameterName == "LastActualsDate").FirstOrDefault());
            }


            return startDate;
        }

        /// <summary>
        /// Adds one day to the parsed date, goes back 36 months and snaps to the first of that
        /// month. Example: the last day of June becomes the first of July three years earlier. That
        /// value wins when it is earlier than the current start, or when the start is
        /// default(DateTime) with year 1. A missing or unparsable parameter keeps the current
        /// start.
        /// </summary>
        private DateTime ensureAtLeastBeginningOfPreviousYear(DateTime definedStartDate,
            CustomSetupParameter customSetupParameter)
        {
            if (customSetupParameter == null) return definedStartDate;

            DateTime transactionDate;
            try
            {
                transactionDate = DateTime.Parse(customSetupParameter.ParameterValue.ToString());
            }
            catch (Exception)
            {
                return definedStartDate;
            }

            var startScenario2 = transactionDate.AddDays(1).AddMonths(-36);
            startScenario2 = new DateTime(startScenario2.Year, startScenario2.Month, 1);

            if (startScenario2 < definedStartDate || definedStartDate.Year == 1) return startScenario2;

            return definedStartDate;
        }

        /// <summary>
        /// Moves the direct children that belong in forecast into a Forecast group. The group is
        /// created at index 0 of inputs when missing, and nothing is created when there is nothing
        /// to move.
        /// </summary>
        private static void moveInputsNotInActualsOrConstantsToForecast(IGroupNode inputsGroup)
        {
            if (inputsGroup == null) return;

            List<INode> children = inputsNotInActualsOrConst(inputsGroup);

            if (!children.Any()) return;

            IGroupNode forecastGroup = inputsGroup.Children.
                OfType<IGroupNode>().
                FirstOrDefault(x => x.Name == "Forecast");

            if (forecastGroup == null)
            {
                forecastGroup = inputsGroup.Parent.NodeFactory.GroupNode(inputsGroup.Parent);
                forecastGroup.Name = "Forecast";
                forecastGroup.MoveToGroup(inputsGroup, 0);
            }

            foreach (var childNode in children)
            {
                childNode.MoveToGroup(forecastGroup);
            }
        }

        /// <summary>
        /// Takes direct equation nodes and every child group except one named exactly "Actuals" and
        /// the model constants group; any other kind of child node is skipped.
        /// </summary>
        private static List<INode> inputsNotInActualsOrConst(IGroupNode inputsGroup)
        {
            if (inputsGroup == null) return new List<INode>();

            List<INode> result = new List<INode>();

            foreach (INode child in inputsGroup.Children)
            {
                if (child is IEquationNode) result.Add(child);

                if (child is IGroupNode)
                {
                    IGroupNode childGroup = (IGroupNode) child;

                    if (childGroup.Name != "Actuals" && !childGroup.IsModelConstantsGroup)
                        result.Add(child);
                }
            }

            return result;
        }

        /// <summary>
        /// Handles only three parameter names. Others, such as those read by addLineItems,
        /// determineBestStartDate or the circularity check, are ignored here. The casts throw when
        /// a value is not the expected KeyValuePair or bool.
        /// </summary>
        private void processCustomSetup(IProject project, CustomSetup customSetup)
        {
            if (customSetup == null) return;
            List<CustomSetupParameter> customParams = customSetup.CustomSetupList;
            if (customParams == null || !customParams.Any()) return;

            foreach (var principleAndLabel in customParams)
            {
                if (principleAndLabel.ParameterName == "SetGroupDisplayName")
                {
                    var keyAndValue = (KeyValuePair<string, string>) principleAndLabel.ParameterValue;
                    // The key is a fully qualified group name such as "Inputs.Actuals"; groups
                    // that cannot be found are skipped.
                    IGroupNode group = project.GetGroupOfFullyQualifiedName(keyAndValue.Key);

                    if (group != null) group.DisplayName = keyAndValue.Value;
                }

                if (principleAndLabel.ParameterName == "BlankLineAfterRowTotals")
                {
                    bool parameterValue = (bool) principleAndLabel.ParameterValue;

                    ModelMakerOptions.Instance.BlankLineAfterTotalsOnReports = parameterValue;
                }

                if (principleAndLabel.ParameterName == "StripTrailingScenario")
                {
                    var stripTrailingScenario = (bool) principleAndLabel.ParameterValue;

                    ModelMakerOptions.StripTrailingScenarioInLabels = stripTrailingScenario;
                }
            }
        }

        /// <summary>
        /// Does nothing without scenarios. LORVOTRO uses the exclusive switching approach, the
        /// one-sheet-per-group layout flag is passed on, and the selector is named "Active
        /// Scenario".
        /// </summary>
        private void applyScenariosToAllInputsAndPlaceholdersExceptDatesAndFlags(IProject project,
            IModelBlueprintv2 bp, clientFormatting clientFormat)
        {
            bool exclusiveSwitchingApproach = clientFormat == clientFormatting.LORVOTRO;

            List<string> scenarioList = bp.SetupParameters.ScenarioList;
            if (scenarioList == null || !scenarioList.Any()) return;

            project.AddScenariosToInputs(exclusiveSwitchingApproach, true,
                ModelMakerOptions.Instance.InputSheetLayout == LayoutOption.OneSheetPerGroup,
                scenarioList, "Active Scenario");
        }

        /// <summary>
        /// Picks the actuals end date. A LastActualsDate parameter, moved back to a period end,
        /// wins; otherwise the LORVOTRO fallback is used; with neither, no actuals are added.
        /// Actuals are then built from inputs into Factors, or Unallocated when there is no Factors
        /// group.
        /// </summary>
        private void addActualsIfNeeded(IProject project, IModelBlueprintv2 bp, DateTime? lastActualsHack)
        {
            DateTime? specifiedActualsDate;

            if (bp.SetupParameters?.CustomSetup?.CustomSetupList == null)
            {
                if (lastActualsHack == null) return;

                specifiedActualsDate = lastActualsHack;
            }
            else
            {
                specifiedActualsDate = getLastActualsDateIfSpecified(bp, project);
                if (specifiedActualsDate == null)
                {
                    if (lastActualsHack == null) return;

                    specifiedActualsDate = lastActualsHack ?? DateTime.MinValue;
                }
            }

            project.ActualsHelper = new ActualsHelper(project);

            IGroupNode actualsDestGroup = project.FactorsGroup ?? project.UnallocatedGroup;

            project.ActualsHelper.AddActuals(project.InputsGroup, actualsDestGroup, true);

            IEquationNode actualsEnd = project.ActualsHelper.LastActualsDate;
            // The date is stored as its OLE Automation serial number, written as text, so the
            // model reads it as a number.
            actualsEnd.EquationOBXInternal = specifiedActualsDate.Value.ToOADate().ToString();

            var constantsGroup = project.InputsGroup.Children.
                OfType<IGroupNode>().FirstOrDefault(x => x.IsModelConstantsGroup);

            if (constantsGroup != null)
            {
                // Keeps the last actuals date among the model constants, which
                // makeSureConstantsGroupIsLastInInputs later places at the end of inputs.
                actualsEnd.MoveToGroup(constantsGroup);
            }
        }

        /// <summary>
        /// Reads the first LastActualsDate entry. Returns null when there is none or it does not
        /// parse; otherwise returns the date moved back to a period end on the primary axis.
        /// </summary>
        private static DateTime? getLastActualsDateIfSpecified(IModelBlueprintv2 bp, IProject project)
        {
            var actualsEnd = bp.SetupParameters.CustomSetup?.CustomSetupList.Where(x => x.ParameterName == "LastActualsDate")
                .FirstOrDefault();
            if (actualsEnd == null) return null;
            if (DateTime.TryParse(actualsEnd.ParameterValue.ToString(), out var val))
                return
                    adjustToPeriodEnd(val,
                        project.TimeNode(TimeAxis.Primary));
            return null;
        }

        /// <summary>
        /// Walks period ends from index 1 and returns the end one index below the first end later
        /// than the value. Example: a value after EndOfPeriodX(2) but before EndOfPeriodX(3)
        /// returns EndOfPeriodX(2), and a value before EndOfPeriodX(1) returns EndOfPeriodX(0).
        /// When no end up to NumberOfPeriods − 1 is later, or the axis has at most one period,
        /// EndDate is returned.
        /// </summary>
        private static DateTime adjustToPeriodEnd(DateTime parameterValue, ITimeNode timeNode)
        {
            for (int i = 1; i < timeNode.NumberOfPeriods; i++)
            {
                var currentEnd = timeNode.EndOfPeriodX(i);
                if (parameterValue < currentEnd) return timeNode.EndOfPeriodX(i - 1);
            }

            return timeNode.EndDate;
        }

        /// <summary>
        /// Colours come from the template book palette; an empty palette leaves groups as they are.
        /// The inputs group itself gets no colour, but its child groups start at level 0 like other
        /// top-level groups. Unallocated is skipped unless the flag is false.
        /// </summary>
        private void setGroupColours(IProject project, XLTemplateBook templateBook,
            bool ignoreUnallocatedAndChildren = true)
        {
            var groupColourPalette = templateBook.GroupColourPalette;
            if (!groupColourPalette.Any()) return;

            foreach (var item in project.TopLevelGroups)
            {
                if (item.IsInputsGroup)
                {
                    foreach (var child in item.Children.OfType<IGroupNode>())
                    {
                        applyPaletteToGroupAndChildren(child, groupColourPalette, 0);
                    }
                }
                else
                {
                    if (ignoreUnallocatedAndChildren && item.IsUnallocatedGroup) continue;
                    applyPaletteToGroupAndChildren(item, groupColourPalette, 0);
                }
            }
        }

        /// <summary>
        /// Colours by depth: level n takes palette[n], and recursion stops once the palette runs
        /// out. With three colours, a top group, its children and its grandchildren get colours 0,
        /// 1 and 2, while deeper groups keep the colour they had. Callers start at level 0, so a
        /// non-empty palette is enough to avoid an index error.
        /// </summary>
        private void applyPaletteToGroupAndChildren(IGroupNode item, List<Color> groupColourPalette, int level)
        {
            item.TabOrHeaderColour = groupColourPalette[level];
            level = level + 1;

            if (groupColourPalette.Count() > level)
            {
                foreach (var child in item.Children.OfType<IGroupNode>())
                {
                    applyPaletteToGroupAndChildren(child, groupColourPalette, level);
                }
            }
        }

        /// <summary>
        /// For each line item it finds or creates a node with the item's label and looks up the
        /// first output line that refers to it. The node then gets its own group under Revenue or
        /// Costs, or is bound to an imported component's output. bp.Outputs is enumerated for every
        /// item, so it must be non-null whenever LineItems is.
        /// </summary>
        private void addLineItems(IProject project, IModelBlueprintv2 bp,
            IGroupNode revenueItemsGroup, IGroupNode costItemsGroup, IGroupNode subTotalsGroup)
        {
            if (project == null) throw new ArgumentNullException(nameof(project));
            if (bp == null) throw new ArgumentNullException(nameof(bp));

            if (bp.LineItems != null)
            {
                foreach (LineItem item in bp.LineItems)
                {
                    IEquationNode node = getExistingOrMakeNewVariableNode(project, item.Label);

                    OutputLineItem associatedOutput = null;

                    // Stops at the first output that lists this LineItemID; later outputs are not
                    // checked.
                    foreach (var o in bp.Outputs)
                    {
                        associatedOutput = o.OutputLineItems.FirstOrDefault(x => x.LineItemID == item.LineItemID);

                        if (associatedOutput != null) break;
                    }

                    IGroupNode importedGroupNode = null;
                    // With no component, the item gets a group named after its label under Costs
                    // or Revenue, and the node is moved into it.
                    if (string.IsNullOrWhiteSpace(item.ComponentToUse))
                    {
                        IGroupNode groupToMoveTo;

                        if (item.IsCost)
                            groupToMoveTo = costItemsGroup;
                        else
                            groupToMoveTo = revenueItemsGroup;

                        IGroupNode newGroupNode = project.NodeFactory.GroupNode(project);
                        newGroupNode.Name = item.Label;
                        newGroupNode.MoveToGroup(groupToMoveTo);

                        node.MoveToGroup(newGroupNode);
                    }
                    else
                    {
                        // Scaling follows the PriceUnitsScaling switch, false by default; LORVOTRO
                        // builds queue it as true.
                        var scalePriceUnits = bp.GetCustomParameterSwitchIfExists("PriceUnitsScaling", false);
                        importedGroupNode = importComponent(project, item, scalePriceUnits);

                        // The imported group is placed before binding, so the bound node ends up
                        // inside a group that already sits in Revenue, Costs or Subtotals.
                        decideWhereToPutNewFormulas(item, associatedOutput, importedGroupNode, revenueItemsGroup,
                            costItemsGroup, subTotalsGroup);

                        // Components whose name contains "ARR snowball" are linked by an equation
                        // rather than merged.
                        node = bindNodeToComponentOutput(node, importedGroupNode, item.ComponentToUse.Contains("ARR snowball"));
                    }

                    // Formulas for names that do not exist yet are created in the node's group.
                    // That group may be null here, in which case addOneCustomFormula uses
                    // Unallocated.
                    addCustomFormulasIfAny(project, item.CustomFormulas, node.Group);

                    if (!string.IsNullOrWhiteSpace(item.Unit))
                        node.Units = new Unit(item.Unit);

                    node.Parent = project;

                    //See if we can put them somewhere sensible
                    if (node.Group == null)
                    {
                        // Fallback placement for a node that still has no group: a plain node goes
                        // by output style and cost flag, an imported one into its component group.
                        if (importedGroupNode == null)
                        {
                            decideWhereToPutNewFormulas(item, associatedOutput, node, revenueItemsGroup, costItemsGroup,
                                subTotalsGroup);
                        }
                        else
                        {
                            node.MoveToGroup(importedGroupNode);
                        }
                    }

                    // Makes sure the node is listed among its group's children without adding it
                    // twice.
                    if (!node.Group.Children.Contains(node)) node.Group.Children.Add(node);

                    // Add throws on a repeated LineItemID, which ends the build.
                    _lineItemToNodeMap.Add(item.LineItemID, node);
                }
            }
        }

        /// <summary>
        /// A style containing "total" in any case, such as "subTotal" or "Total", sends the node to
        /// Subtotals. Otherwise cost items go to Costs and all others to Revenue. Style must be
        /// non-null whenever an output line exists.
        /// </summary>
        private static void decideWhereToPutNewFormulas(LineItem item, OutputLineItem associatedOutput, INode component,
            IGroupNode revenueItemsGroup, IGroupNode costItemsGroup, IGroupNode subTotalsGroup)
        {
            if (associatedOutput != null && associatedOutput.Style.IndexOf("total", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                component.MoveToGroup(subTotalsGroup);
            }
            else
            {
                if (item.IsCost)
                    component.MoveToGroup(costItemsGroup);
                else
                    component.MoveToGroup(revenueItemsGroup);
            }
        }

        /// <summary>
        /// Reuses a node of the same name from the base model when one exists, so a line item can
        /// take over an existing variable; otherwise it makes a new variable node.
        /// </summary>
        private IEquationNode getExistingOrMakeNewVariableNode(IProject project, string label)
        {
            IEquationNode node = project.FindEqnNodeByName(label, false);
            if (node == null)
            {
                node = project.NodeFactory.VariableNode(project);
                node.Name = label;
                node.Parent = project;
            }

            return node;
        }

        /// <summary>
        /// Null or empty lists do nothing. Formulas are added in order, so a later formula for the
        /// same name overwrites the equation set by an earlier one.
        /// </summary>
        private void addCustomFormulasIfAny(IProject project, IList<string> customFormulas, IGroupNode destGroupForAutoCreatedNodes)
        {
            if (project == null) throw new ArgumentNullException(nameof(project));

            if (customFormulas == null || !customFormulas.Any()) return;

            foreach (var customFormula in customFormulas)
            {
                addOneCustomFormula(project, customFormula, destGroupForAutoCreatedNodes);
            }
        }

        /// <summary>
        /// Expects "name = expression" and splits at the first '=' only, so the expression may
        /// itself contain '='. Example: "Revenue = Units * Price" gives the name "Revenue" after
        /// VarNameNoBrackets and the equation "Units * Price". With '{' present, the name is taken
        /// from the text before the first brace, and the whole string goes to addFormulaWithUnits.
        /// </summary>
        private void addOneCustomFormula(IProject project, string formula, IGroupNode destGroupForAutoCreatedNodes)
    	{
    	    if (destGroupForAutoCreatedNodes == null)
    	        destGroupForAutoCreatedNodes = project.UnallocatedGroup;
    	    
    	    var parts = formula.Split(new[] {'='}, 2);
    		// Text without '=' is rejected before any node is created.
    		if (parts.Length != 2) throw new ArgumentException("Invalid formula", nameof(formula));
    
    		string variableName;
    		if (formula.Contains("{"))
    		{
    			variableName = VariableNode.VarNameNoBrackets(formula.Split(new[] {'{'}, 2)[0].Trim());
    	    }
    		else
    		{
    			variableName = VariableNode.VarNameNoBrackets(parts[0].Trim());
    		}
    		
    		IEquationNode node = project.FindEqnNodeByName(variableName, false);
    		
    		if (node == null)
    		{
       		    // Names that are not found get a new node in the given group, so later formulas
       		    // can refer to them by name.
       		    node=autoCreateNode(project, destGroupForAutoCreatedNodes);

    		    node.Name = variableName;
    		}
    
    		if (formula.Contains("{"))  //add formula with units
    		{
    			addFormulaWithUnits(formula, node);
    		}
    		else //straight forward, no units
    		{
    			node.EquationOBXInternal = parts[1].Trim();
    		}
    	}

        /// <summary>
        /// The parsed expression replaces the equation. The node's unit is replaced only when it
        /// already has one. Precedents named in the expression that exist and carry a non-empty
        /// unit take that unit; unknown precedents are skipped.
        /// </summary>
        private void addFormulaWithUnits(string formula, IEquationNode node)
        {
            var customFormulaHelper = addOneCustomFormulaWithUnits(formula);

            node.EquationOBXInternal = customFormulaHelper.Expression;

            if (node.Units != null)
            {
                node.Units = new Unit(customFormulaHelper.Unit);
            }

            if (customFormulaHelper.HasUnitsInExpression)
            {
                IProject project = node.Parent;

                foreach (var precedentLabelAndUnit in customFormulaHelper.PrecedentLabelsAndUnits())
                {
                    var precedent = project.FindEqnNodeByName(precedentLabelAndUnit.Key, false);
                    if (precedent == null) continue;
                    if (!string.IsNullOrEmpty(precedentLabelAndUnit.Value))
                        precedent.Units = new Unit(precedentLabelAndUnit.Value);
                }
            }
        }

        /// <summary>
        /// Makes a variable node parented to the project and moves it into the given group; the
        /// caller names it.
        /// </summary>
        private static IEquationNode autoCreateNode(IProject project, IGroupNode destGroup)
    	{
    	    IEquationNode node = project.NodeFactory.VariableNode(project);
    	    node.Parent = project;
    
    	    node.MoveToGroup(destGroup);

    		return node;
    	}

        /// <summary>
        /// Callers have already checked for '=', so the null result of the parser is not reached
        /// from addFormulaWithUnits.
        /// </summary>
        private NameAndFormula addOneCustomFormulaWithUnits(string formula)
        {
            return getNameAndFormulaFromExpression(formula);
        }

        /// <summary>
        /// Example: "/[Sales {GBP}/]* = Units * Price". The left side is trimmed and loses the
        /// trailing '*', then the "/[" and "/]" wrappers, leaving "Sales {GBP}". The brace match
        /// gives the unit "GBP" and the name "Sales".
        /// </summary>
        private static NameAndFormula getNameAndFormulaFromExpression(string value)
        {
            var parts = value.Split(new[] {'='}, 2);

            if (parts.Length == 2)
            {
                string formula = parts[1];
                string namebit = parts[0].Trim().TrimEnd('*');
                var unit = "";

                if (namebit.StartsWith("/["))
                {
                    namebit = namebit.Substring(2);
                }

                if (namebit.EndsWith("/]"))
                    namebit = namebit.Substring(0, namebit.Length - "/]".Length);

                var units = unitRegexMatch.Matches(namebit);
                if (units.Count > 0)
                {
                    unit = units[0].Groups[1].Value.Trim(new[]
                    {
                        '{',
                        '}'
                    }).Trim();
                    namebit = namebit.Split(new[] {'{'}, 2)[0].Trim();
                }

                // Tested on the whole trimmed input and case-sensitive, so only text ending
                // exactly in "constant" marks a constant.
                var isConstant = value.Trim().EndsWith("constant");

                // The formula part is passed on untrimmed; input without '=' returns null.
                return new NameAndFormula(VariableNode.VarNameNoBrackets(namebit), formula, unit, isConstant);
            }

            return null;
        }

        /// <summary>
        /// Builds one report per output, titled with its sheet name, with one line per output line
        /// item in list order. An unknown LineItemID throws. LORVOTRO turns the exact style
        /// "subTotal" into "Total"; other styles pass through unchanged.
        /// </summary>
        private void addOutputs(IProject project, IModelBlueprintv2 bp, clientFormatting clientFormat)
        {
            if (bp.Outputs != null)
            {
                foreach (var o in bp.Outputs)
                {
                    IReport report = project.NodeFactory.Report(project);
                    report.Title = o.SheetName;

                    project.Reports.Add(report);

                    if (o.OutputLineItems != null)
                    {
                        for (int i = 0; i < o.OutputLineItems.Count; i++)
                        {
                            OutputLineItem outputItem = o.OutputLineItems[i];

                            IEquationNode nodeToReport;

                            if (_lineItemToNodeMap.ContainsKey(outputItem.LineItemID))
                            {
                                nodeToReport = _lineItemToNodeMap[outputItem.LineItemID];
                            }
                            else
                            {
                                throw new InvalidOperationException("Could not find the line item " +
                                                                    outputItem.LineItemID);
                            }

                            //If we did not import it, maybe add it to the project
                            if (nodeToReport.Parent == null)
                                nodeToReport.Parent = project;

                            // Nodes not yet parented were given the project just above, so every
                            // reported node belongs to it.
                            IReportLine line = project.NodeFactory.ReportLine(nodeToReport, report);
                            
                            string style = outputItem.Style;

                            if (clientFormat == clientFormatting.LORVOTRO && style == "subTotal") style = "Total";

                            line.ReportFormatName = style;
                            line.SwitchSignForReport = outputItem.SwitchSignForReport;

                            report.AddLine(line);

                            // BlankLineAfter adds a report header named with a single space after
                            // the line.
                            if (outputItem.BlankLineAfter)
                            {
                                IReportHeader header = (IReportHeader)project.NodeFactory.ReportHeader(report, 1, null);
                                header.Name = " ";
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Merges the component file from LibraryLocation/BuildServiceComponents into the project
        /// using the item's parameters. Price units may be rewritten before the merge, and cost
        /// items are renamed after it.
        /// </summary>
        private static IGroupNode importComponent(IProject project, LineItem item, bool scalePriceUnits)
        {
            if (project == null) throw new ArgumentNullException(nameof(project));

            string buildService = item.ComponentToUse;
            Dictionary<string, string> parameters = item.Parameters;

            var serviceFileLocation = Path.Combine(ModelMakerOptions.LibraryLocation, BuildServiceComponentsFolder, buildService);

            IImporter helper = project.NodeFactory.Importer();
            if (helper == null) throw new NullReferenceException("Could not make the import helper");

            IEquationNode unitScaler = null;

            // Runs only with scaling on and a %%volumeunits%% parameter. Example: default unit
            // "GBP", volume "tonnes" and price units "m" give "m GBP per tonnes" and the
            // "millions" scaler, with equation 1000000 and unit "1/m". Other values keep the plain
            // "price per volume" text and no scaler. A missing %%priceunits%% key throws inside
            // the try and is swallowed, leaving the parameters and scaler unchanged.
            if (scalePriceUnits && parameters.ContainsKey("%%volumeunits%%"))
            {
                var volUnits = parameters["%%volumeunits%%"];
                var priceUnits = project.DefaultUnit.ExternalRepresentation;
                try
                {
                    string newUnits;
                    switch (parameters["%%priceunits%%"])
                    {
                        case "m":
                            newUnits = "m " + priceUnits + " per " + volUnits;
                            unitScaler = makeOrGetUnitScaler(project, "millions", "1000000", "1/m");
                            break;

                        case "thousands":
                            newUnits = "000s " + priceUnits + " per " + volUnits;
                            unitScaler = makeOrGetUnitScaler(project, "thousands", "1000", "1/000s");
                            break;

                        case "1/m":
                            newUnits = priceUnits + " per m " + volUnits;
                            unitScaler = makeOrGetUnitScaler(project, "1/millions", "0.000001", "m");
                            break;

                        case "1/thousands":
                            newUnits = priceUnits + " per 000s " + volUnits;
                            unitScaler = makeOrGetUnitScaler(project, "1/thousands", "0.001", "000s");
                            break;

                        default:
                            newUnits = priceUnits + " per " + volUnits;
                            break;
                    }

                    parameters["%%priceunits%%"] = newUnits;
                }
                catch (Exception)
                {
                }
            }

            // The rewritten parameters are passed on, so the component receives the new price
            // units text.
            IGroupNode result = helper.MergeDiagrams(project, serviceFileLocation, parameters);

            // For cost items, Price and Sold (and price and sold) in node names become Cost and
            // Bought (cost and bought). An ArgumentException from one rename skips that node's
            // remaining renames.
            if (scalePriceUnits && item.IsCost)
            {
                foreach (var child in result.ChildrenEqnNodesIncludingSubGroups().ToList())
                {
                    try
                    {
                        child.Name = child.Name.Replace("Price", "Cost");
                        child.Name = child.Name.Replace("Sold", "Bought");

                        child.Name = child.Name.Replace("price", "cost");
                        child.Name = child.Name.Replace("sold", "bought");
                    }
                    catch (ArgumentException)
                    {
                    }
                }
            }

            // The scaler becomes a constant in the model constants group with a whole-number
            // format. The component's single direct Output node then gets its equation wrapped and
            // multiplied by the scaler's equation-format name. More than one Output node makes
            // SingleOrDefault throw, and an Output node with actuals is refused.
            if (unitScaler != null)
            {
                moveToModelConstants(unitScaler, project);

                unitScaler.IsConstant = true;

                unitScaler.NumberFormatOverride = "0;(0);@";

                //Add scaler to output of component
                IEquationNode scalableOutput = result.Children.OfType<IEquationNode>().
                    SingleOrDefault(e => e.StandardDescription != null && e.StandardDescription.Name == "Output");

                if (scalableOutput != null)
                {
                    if (scalableOutput.HasActuals)
                    {
                        throw new NotSupportedException("Scaling a component output that has actuals is not supported");
                    }

                    scalableOutput.EquationOBXInternal = "(" + scalableOutput.EquationOBXInternal + ") * " +
                                                         unitScaler.VarNameInEquationFormat;
                }
            }

            return result;
        }

        /// <summary>
        /// Reuses a node of that name, so every component scaled the same way shares one scaler; a
        /// new one gets the given equation and unit.
        /// </summary>
        private static IEquationNode makeOrGetUnitScaler(IProject project, string name, string eqn, string units)
        {
            IEquationNode result = project.FindEqnNodeByName(name, false);
            if (result == null)
            {
                result = project.AddNewVariable();
                result.Name = name;
                result.EquationOBXInternal = eqn;
                result.Units = new Unit(units);
            }

            return result;
        }

        /// <summary>
        /// Leaves the node where it is when no model constants group is found among the project's
        /// nodes.
        /// </summary>
        private static void moveToModelConstants(IEquationNode unitScaler, IProject project)
        {
            var constantsGroup = project.Nodes.OfType<IGroupNode>().Where(x => x.IsModelConstantsGroup).FirstOrDefault();
            if (constantsGroup != null)
            {
                unitScaler.MoveToGroup(constantsGroup);
            }
        }

        /// <summary>
        /// Needs exactly one direct child equation node whose standard description is Output; none
        /// throws, and more than one makes SingleOrDefault throw. With linkReport, the line item
        /// node keeps its place and its equation simply refers to the output. Otherwise MergeHelper
        /// merges the two into one node. That node takes the line item's label and moves into the
        /// component group, and callers must use the returned node.
        /// </summary>
        private static IEquationNode bindNodeToComponentOutput(IEquationNode node, IGroupNode componentGroup, bool linkReport)
        {
            if (node == null) throw new ArgumentNullException(nameof(node));
            if (componentGroup == null) throw new ArgumentNullException(nameof(componentGroup));

            IEquationNode outputNode = componentGroup.Children.OfType<IEquationNode>().
                SingleOrDefault(e => e.StandardDescription != null && e.StandardDescription.Name == "Output");

            if (outputNode == null)
            {
                throw new NullReferenceException("Component " + componentGroup.Name +
                                                 "does not have an output node");
            }

            if (linkReport)
            {
                node.EquationOBXInternal = VariableNode.varNameInternalFormat(outputNode.Name);
                return node;
            }

            string originalName = node.Name;

            //(f) Node X will then be a drop-in replacement for node Y. 
            var merger = new MergeHelper();

            string reason = "";

            IEquationNode result = merger.DoMerge(outputNode, node, ref reason);
            if (result == null) throw new InvalidOperationException("Could not merge the component output with the node because " + reason);

            result.Name = originalName;

            result.MoveToGroup(componentGroup);
            return result;
        }

        /// <summary>
        /// Builds on the screen's project step by step. The order matters because the axes and
        /// currency must exist before modules import, and placeholders move to inputs before the
        /// named nodes are filled. There is no finally, so an exception leaves alerts at the
        /// blueprint's setting and the screen hidden.
        /// </summary>
        private void createModelFromBluePrint(Application xl, IModelBlueprint bp)
        {
            var originalSuppressAlertsState = UIGlobals.SuppressAlerts;

            UIGlobals.SuppressAlerts = bp.SuppressMessages;
            MainScreen screen = MainScreenFactory.NewScreen(xl, this.addLibraryPathIfNeeded(bp.modelType, ".obz"), false, true);

            screen.Visible = false;

            //set up the time node to what we need
            ITimeNode timeNode = screen.Project.TimeNode(TimeAxis.Primary);

            timeNode.TimeStep = bp.PrimaryTimeStep;
            // The primary axis keeps the base model's period count but never less than 2.
            int numberOfPeriods = timeNode.NumberOfPeriods;

            if (numberOfPeriods < 2) numberOfPeriods = 2;

            timeNode.NumberOfPeriods = numberOfPeriods;

            timeNode.StartDate = bp.startDate;
            timeNode.Axis = TimeAxis.Primary;

            timeNode = screen.Project.TimeNode(TimeAxis.Secondary);

            // Without a distinct secondary step, any secondary axis is removed. Otherwise one is
            // made from the construction duration when missing, then given the step, at least 2
            // periods and the model start date.
            if (bp.SecondaryTimeStep == timeStep.Unknown || bp.SecondaryTimeStep == bp.PrimaryTimeStep)
            {
                if (timeNode != null)
                    Project.Nodes.Remove(timeNode);
            }
            else
            {
                if (timeNode == null)
                {
                    timeNode = getSecondaryTimeNode(bp.constructionDuration, bp.startDate);
                    screen.Project.Nodes.Add(timeNode);
                }

                timeNode.TimeStep = bp.SecondaryTimeStep;
                numberOfPeriods = timeNode.NumberOfPeriods;

                if (numberOfPeriods < 2) numberOfPeriods = 2;

                timeNode.NumberOfPeriods = numberOfPeriods;

                timeNode.StartDate = bp.startDate;
                timeNode.Axis = TimeAxis.Secondary;
            }

            // The international currency is used only when it is non-empty and the model type
            // contains "Project Finance"; otherwise the local currency becomes the default unit.
            if (string.IsNullOrEmpty(bp.internationalCurrency) || !bp.modelType.Contains("Project Finance"))
            {
                screen.Project.DefaultUnit = new Unit(bp.localCurrency);
            }
            else
            {
                screen.Project.DefaultUnit = new Unit(bp.internationalCurrency);
            }


            //get the modules
            string moduleLocation = Path.Combine(ModelMakerOptions.LibraryLocation, "AI modules");

            // Each module resolves to "<name>.obc" under "AI modules". If that is missing, a
            // ".obc.lnk" shortcut beside it is followed; otherwise FileNotFoundException names the
            // shortcut path. Modules import in list order.
            foreach (var module in bp.modules)
            {
                var modulePath = System.IO.Path.Combine(moduleLocation, module);

                modulePath = System.IO.Path.ChangeExtension(modulePath, ".obc");
        
                if (System.IO.File.Exists(modulePath))
                {
                    screen.cmdDoImport(modulePath);
                }
                else
                {
                    modulePath = modulePath + ".lnk";

                    if (System.IO.File.Exists(modulePath))
                    {
                        screen.cmdDoImport(getShortcutTarget(modulePath));
                    }
                    else
                    {
                        throw new System.IO.FileNotFoundException(modulePath);
                    }
                }
            }

            //if we have an international currency
            //replace any refs to %%local currency%% in units names
            //with the local currency logic will not deal with this, which
            //is correct, but not particularly usefull
            if (!string.IsNullOrEmpty(bp.internationalCurrency))
            {
                // Works on a snapshot list. Example: with local currency "EUR", the unit "%%local
                // currency%% per day" becomes "EUR per day".
                foreach (IEquationNode node in screen.Project.EquationNodes().ToList())
                {
                    if (node.Units != null)
                    {
                        string units = node.Units.ExternalRepresentation;
                        if (!string.IsNullOrEmpty(units))
                        {
                            if (units.Contains("%%local currency%%"))
                            {
                                node.Units = new Unit(units.Replace("%%local currency%%", bp.localCurrency));
                            }
                        }
                    }
                }
            }

            //now get the model to fill in the modules
            screen.cmdMoveAllPlaceholdersToInputs(null, true);

            //fill in the details asked for, and hope that it is right
            
            //first the financial year end month number
            IEquationNode yearEndMonth = screen.Project.FindStandardNode(StandardNameEnum.FinancialYearFunction, true, false);
            // The year-end month is written as its number, e.g. 12 for December. Here and below,
            // nodes missing from the base model are skipped.
            if (yearEndMonth != null)
            {
                yearEndMonth.EquationOBXInternal = bp.financialYearEnd.Month.ToString();
            }
            
            //now the project specific elements
            IEquationNode constructionDuration = screen.Project.FindEqnNodeByName("Construction duration", false);
            if (constructionDuration != null)
            {
                constructionDuration.EquationOBXInternal = bp.constructionDuration.ToString();
            }

            IEquationNode operationalDuration = screen.Project.FindEqnNodeByName("Operational period duration", false);
            if (operationalDuration != null)
            {
                operationalDuration.EquationOBXInternal = bp.YearsOfOperations.ToString();
            }

            IEquationNode financeDate = screen.Project.FindEqnNodeByName("Financial close date", false);
            if (financeDate != null)
            {
                // The close date is stored as its OLE Automation serial number, written as text.
                financeDate.EquationOBXInternal = bp.financialCloseDate.ToOADate().ToString();
            }

            //and the corporate specific elements
            if (!bp.modelType.Contains("Project Finance") && bp.Duration > 0)
            {
                // Non-Project Finance models with a positive Duration get the primary axis reset
                // to the blueprint's step, count and start. This overrides the at-least-two period
                // count set earlier.
                ITimeNode node = screen.Project.TimeNode(TimeAxis.Primary);
                if (node != null)
                {
                    node.TimeStep = bp.PrimaryTimeStep;
                    node.NumberOfPeriods = bp.NumberOfPrimaryPeriods;
                    node.StartDate = bp.startDate;
                }
            }

            // AddActualsCommand receives default(DateTime) when ActualsDate is null, which
            // actualsNeeded allows for non-Project Finance models.
            if (actualsNeeded(bp))
            {
                AddActualsCommand command = new AddActualsCommand();
                command.Execute(bp.ActualsDate.GetValueOrDefault());
            }

            new DefaultUnitsCommand().Execute(screen.Project.EquationNodes().ToList());

            switch (bp.DesiredAction)
            {
                // None returns before the last two lines, leaving the screen hidden and alerts at
                // the blueprint's setting.
                case ModelBlueprintAction.None:
                    return;
                case ModelBlueprintAction.ShowInWindow:
                    screen.Show();
                    break;
                case ModelBlueprintAction.ShowInPreview:
                    this.ValidationResults = screen.CreatePreviewModel(new ContentsPageHandler());
                    screen.Show();
                    break;
                case ModelBlueprintAction.Validate:
                    screen.Show();
                    this.ValidationResults = screen.cmdDiagramValidation(new ContentsPageHandler());
                    break;
                case ModelBlueprintAction.SendToExcel:
                    this.ExcelFile = screen.cmdSendToExcel(true, false, true);
                    break;
                default:
                    // Any other action throws with the action's name as the message.
                    throw new InvalidOperationException(bp.DesiredAction.ToString());
            }

            UIGlobals.SuppressAlerts = originalSuppressAlertsState;
            screen.Visible = true;
        }

        /// <summary>
        /// Project Finance models need actuals only when a date is given; every other model type
        /// always gets them.
        /// </summary>
        private static bool actualsNeeded(IModelBlueprint bp)
        {
            if (bp.modelType.Contains("Project Finance")) return bp.ActualsDate != null;

            return true;
        }

        /// <summary>
        /// Swaps in the extension, so "Corporate" or "Corporate.txt" becomes "Corporate.obz". That
        /// path is used when it exists as given, whether absolute or relative to the current
        /// directory. Otherwise it is combined with LibraryLocation, and Path.Combine returns it
        /// unchanged when it is rooted.
        /// </summary>
        private string addLibraryPathIfNeeded(string modelType, string possibleExtension)
        {
            if (string.IsNullOrEmpty(modelType))
            {
                throw new ArgumentException("'modelType' cannot be null or empty.", nameof(modelType));
            }

            if (string.IsNullOrEmpty(possibleExtension))
            {
                throw new ArgumentException("'possibleExtension' cannot be null or empty.", nameof(possibleExtension));
            }


            var modelTypeOnly = Path.ChangeExtension(modelType, possibleExtension);

            if (File.Exists(modelTypeOnly))
            {
                return modelTypeOnly;
            }
            else
            {
                return Path.Combine(ModelMakerOptions.LibraryLocation, modelTypeOnly);
            }
        }

        /// <summary>
        /// Lazy brace match: in "Sales {GBP} {m}" the first match's group 1 is "GBP", which
        /// getNameAndFormulaFromExpression uses as the unit.
        /// </summary>
        static Regex unitRegexMatch = new Regex("{(.*?)}", RegexOptions.Compiled);

        /// <summary>
        /// Resolves a shortcut through the Windows Shell COM objects. A link returns its target
        /// path, an item that is not a link returns the input path, and an item that cannot be
        /// found gives an empty string.
        /// </summary>
        private static string getShortcutTarget(string shortcutFilename)
        {
            string pathOnly = System.IO.Path.GetDirectoryName(shortcutFilename);
            string filenameOnly = System.IO.Path.GetFileName(shortcutFilename);

            Shell32.Shell shell = new Shell32.Shell();
            Shell32.Folder folder = shell.NameSpace(pathOnly);
            Shell32.FolderItem folderItem = folder.ParseName(filenameOnly);
            if (folderItem != null)
            {
                if (folderItem.IsLink)
                {
                    return ((Shell32.ShellLinkObject)folderItem.GetLink).Path;
                }

                return shortcutFilename;
            }

            return "";
        }
    }
}
