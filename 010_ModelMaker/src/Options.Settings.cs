/*
 * Shows the program's stored settings in the Options dialog's controls and writes them back, with
 * both ends working on ModelMakerOptions: some settings are instance properties of
 * ModelMakerOptions.Instance and others are static members. The constructor wires every handler
 * and then calls ShowSettings to fill the controls. SaveSettings first checks every number typed
 * and writes nothing unless all of them read; the OK handler uses its result to keep the dialog
 * open on bad input. A menu behind the Manage button exports, imports or resets the settings, and
 * the last two refill the controls through ShowSettings. Small enable helpers keep dependent
 * controls usable only when the box or button above them is chosen.
 */
using System;
using System.Globalization;
using System.IO;
using System.Windows.Forms;
using System.Xml.Linq;
using FenbeRo;

namespace ModelMaker
{
    /// <summary>
    /// The Options dialog's own code: it shows the settings of ModelMakerOptions in the controls
    /// that Options.cs declares and writes them back when the user presses OK. Cancel leaves every
    /// setting as it was.
    /// </summary>
    public partial class Options
    {
        /// <summary>
        /// Maps the file-type combo's index to a save format in both directions, so its order must
        /// match the three item texts added in the constructor. For example, Excel8 is index 2,
        /// which shows "Excel 97-2003 workbook (*.xls)".
        /// </summary>
        private static readonly SpreadsheetGear.FileFormat[] FileFormats =
        {
            SpreadsheetGear.FileFormat.OpenXMLWorkbook,
            SpreadsheetGear.FileFormat.OpenXMLWorkbookMacroEnabled,
            SpreadsheetGear.FileFormat.Excel8
        };

        /// <summary>
        /// InitializeComponent must run first because every later line touches designer controls.
        /// The combo items are added before ShowSettings so that setting SelectedIndex there finds
        /// an item at that index.
        /// </summary>
        public Options(IProject project)
        {
            InitializeComponent();
            this.project = project;
            // Keep this item order in step with FileFormats; ShowSettings and SaveSettings convert
            // between the two only by position.
            cmbExcelFileType.Items.AddRange(new object[] { "Excel workbook (*.xlsx)", "Excel macro-enabled workbook (*.xlsm)", "Excel 97-2003 workbook (*.xls)" });
            _btnOK.Click += btnOK_Click;
            _btnBrowseTemplate.Click += (s, e) => browseFile(txtTemplate, "Excel templates (*.xlsx;*.xltx;*.xlsm)|*.xlsx;*.xltx;*.xlsm|All files (*.*)|*.*");
            _btnMCFile.Click += (s, e) => browseFile(txtMCFile, "VBA macro files (*.bas;*.txt)|*.bas;*.txt|All files (*.*)|*.*");
            _btnBrowseLibraryLocation.Click += btnBrowseLibraryLocation_Click;
            // Opens the manage menu just below the button's lower-left corner: x is 0 and y is the
            // button's height, both in the button's own coordinates.
            _btnManage.Click += (s, e) => mnuManage.Show(_btnManage, 0, _btnManage.Height);
            mnuImportSettings.Click += mnuImportSettings_Click;
            mnuExportSettings.Click += mnuExportSettings_Click;
            mnuResetToDefaults.Click += mnuResetToDefaults_Click;
            // Only the swatch labels change here; the colours reach the settings when SaveSettings
            // reads the labels' BackColor through toSheetColour.
            _btnUseDefaultColors.Click += (s, e) =>
            {
                chkFASTColorExportedFormulas_label.BackColor = System.Drawing.Color.Red;
                chkFASTColorImporting_label.BackColor = System.Drawing.Color.Blue;
            };
            // The swatch label's BackColor holds the chosen colour until it is saved; each swatch
            // opens its own colour dialog.
            chkFASTColorExportedFormulas_label.Click += (s, e) => chooseColour(colorDialog1, chkFASTColorExportedFormulas_label);
            chkFASTColorImporting_label.Click += (s, e) => chooseColour(colorDialog2, chkFASTColorImporting_label);
            _chkFASTBlockStructure.CheckedChanged += (s, e) => enableFASTBlockOptions();
            // These handlers keep a dependent control in step while the user edits. ShowSettings
            // also sets the same Enabled values directly, because CheckedChanged does not fire
            // when Checked is set to the value it already has.
            chkRecoveryBackup.CheckedChanged += (s, e) => NumericUpDownRecoveryBackup.Enabled = chkRecoveryBackup.Checked;
            _chkSpacingRowsSmall.CheckedChanged += (s, e) => txtSpacingRowSize.Enabled = _chkSpacingRowsSmall.Checked;
            _chkCreateFlatFile.CheckedChanged += (s, e) => enableFlatFileOptions();
            rdoNamedRangeOnlySelected.CheckedChanged += (s, e) => enableNamedRangeOptions();
            // Called last so the combo already has its items and every handler is attached when
            // the controls are filled.
            ShowSettings();
        }

        /// <summary>
        /// Fills the controls from the stored settings.
        /// </summary>
        internal void ShowSettings()
        {
            // Instance-level settings are read through this local; the others are static members
            // of ModelMakerOptions and are read by class name.
            var options = ModelMakerOptions.Instance;

            // File
            cmbExcelFileType.SelectedIndex = Math.Max(0, Array.IndexOf(FileFormats, options.SaveFormat));
            // The text boxes hold the location strings as they are, so SaveSettings can compare
            // them later to tell whether the user changed one.
            txtTemplate.Text = ModelMakerOptions.ExcelTemplateLocation;
            txtLibraryLocation.Text = ModelMakerOptions.LibraryLocation;
            chkRecoveryBackup.Checked = ModelMakerOptions.RecoveryBackupEnabled;
            // Clamps the stored interval into the box's range, because setting Value outside
            // Minimum..Maximum throws. For example, with a range of 1 to 60 a stored 0 shows as 1
            // and a stored 90 shows as 60.
            NumericUpDownRecoveryBackup.Value = Math.Max(NumericUpDownRecoveryBackup.Minimum, Math.Min(NumericUpDownRecoveryBackup.Maximum, ModelMakerOptions.RecoveryBackupInterval));
            NumericUpDownRecoveryBackup.Enabled = chkRecoveryBackup.Checked;
            chkIncludeUserName.Checked = ModelMakerOptions.AllowReportUserName;
            chkIncludeTemplateName.Checked = ModelMakerOptions.IncludeTemplateFileName;
            chkIncludeOBXFileName.Checked = ModelMakerOptions.IncludeOBZFileName;
            chkIncludeOBXVersion.Checked = ModelMakerOptions.IncludeOBXVersion;

            // Layout
            txtSpacingBlocks.Text = options.SpacingBetweenBlocks.ToString(CultureInfo.CurrentCulture);
            txtSpacingFormulas.Text = options.SpacingBetweenFormulae.ToString(CultureInfo.CurrentCulture);
            txtSpacingInput.Text = options.SpacingBetweenInputs.ToString(CultureInfo.CurrentCulture);
            txtSpacingSections.Text = options.BlankRowsBeforeSection.ToString(CultureInfo.CurrentCulture);
            _chkSpacingRowsSmall.Checked = options.SpacingRowsSmall;
            txtSpacingRowSize.Text = options.SpacingRowsSize.ToString(CultureInfo.CurrentCulture);
            txtSpacingRowSize.Enabled = _chkSpacingRowsSmall.Checked;
            chkFormulaNameAllRows.Checked = options.InsertNameOfFormulaForAllRows;
            chkGroupCalculationAndResultBlocks.Checked = options.GroupCalcResultBlocks;
            chkHideGridlines.Checked = options.HideGridlines;
            chkFreezeFrames.Checked = options.FreezeFrames;
            chkSubscriptsSeparateColumn.Checked = options.DimensionsInSeparateColumn;
            chkGroupSections.Checked = options.GroupSections;
            chkIngredientSpace.Checked = options.SpacerRowsBetweenIngredients;
            chkAfterIngredientsSpace.Checked = options.SpacerRowAfterIngredients;
            chkHideUnusedRows.Checked = options.HideUnusedRows;
            chkHideUnusedColumns.Checked = options.HideUnusedColumns;
            chkAutoFitColumns.Checked = options.AutoFitColumns;
            chkNavigation.Checked = ModelMakerOptions.IncludeNavigationSheet;
            chkReportsAtFront.Checked = ModelMakerOptions.ReportsAtStart;
            // The box is ticked only for the one-sheet layout; every other stored layout shows
            // unticked, and SaveSettings keeps it unless the box is ticked.
            chkCalcsOneSheet.Checked = options.CalcSheetLayout == LayoutOption.OneSheet;
            chkBlockTitles.Checked = ModelMakerOptions.AddBlockTitles;
            // If the stored result layout is neither of these two, both buttons end up unticked,
            // and SaveSettings then keeps the stored layout.
            optResultGroup.Checked = options.ResultSheetLayout == LayoutOption.OneSheetPerGroup;
            optResultBasic.Checked = options.ResultSheetLayout == LayoutOption.OneSheet;
            // The input layout works the same way: with any other stored value, neither button is
            // ticked and the value is kept on save.
            optOneInputSheet.Checked = options.InputSheetLayout == LayoutOption.OneSheet;
            _optInputConstSeparate.Checked = options.InputSheetLayout == LayoutOption.OneSheetForConstantsOneForSeries;
            txtSectionGroup.Text = ModelMakerOptions.MaximumGroupingDepth.ToString(CultureInfo.CurrentCulture);

            // Text
            txtOpeningBalancePre.Text = options.OpeningBalanceTextPrefix;
            txtClosingBalancePre.Text = options.ClosingBalanceTextPrefix;
            txtOpeningBalanceSuff.Text = options.OpeningBalanceTextSuffix;
            txtClosingBalanceSuff.Text = options.ClosingBalanceTextSuffix;
            txtReportAnn.Text = ModelMakerOptions.ReportSuffixAnnual;
            txtReportSemi.Text = ModelMakerOptions.ReportSuffixSemiAnnual;
            txtReportQly.Text = ModelMakerOptions.ReportSuffixQuarterly;
            textBox1.Text = options.ActualsSuffix;
            textBox2.Text = options.ForecastSuffix;

            // FAST
            _chkFASTBlockStructure.Checked = options.FastBlockStructure;
            chkFASTColorExportedFormulas.Checked = options.FastExportColour;
            chkFASTColorImporting.Checked = options.FastImportColour;
            // Only red, green and blue are carried over, so the swatch is always opaque.
            chkFASTColorExportedFormulas_label.BackColor = toDrawingColour(options.ExportFormulaColor);
            chkFASTColorImporting_label.BackColor = toDrawingColour(options.ImportFormulaColor);
            chkFASTSpacesBetweenArguments.Checked = options.FastSpacesBetweenArguments;
            chkFASTColourCounterflows.Checked = options.FastColourCounterFlowsGrey;
            chkFASTTotalsColumn.Checked = options.FastRowTotals;
            chkFASTLiveLabels.Checked = options.FastLiveLabels;
            chkFASTPyramidStructure.Checked = options.FASTPyramidStructure;
            chkFASTRowAnchorAllLinks.Checked = options.FASTRowAnchorAllLinks;
            chkEnforceSingleFormulaPerBlock.Checked = options.EnforceOneFormulaPerBlock;
            chkFASTFormatOverride.Checked = ModelMakerOptions.ApplyFASTNumberFormatsAndColours;
            chk7LineBalance.Checked = options.FAST7RowBalances;
            // Called directly because the CheckedChanged handler does not run when the box already
            // had this state.
            enableFASTBlockOptions();

            // Scenarios
            txtMCFile.Text = options.VBAMacroFile;
            _chkAddVBA.Checked = options.AddVBA;
            txtNumberOfScenarios.Text = options.NumberOfInputScenarios.ToString(CultureInfo.CurrentCulture);
            txtNumberOfCases.Text = options.NumberOfInputCases.ToString(CultureInfo.CurrentCulture);
            chkScenariosAll.Checked = options.ScenariosForAllInputs;
            // The tolerance is a double, so SaveSettings parses it separately from the whole
            // numbers.
            txtTolerance.Text = ModelMakerOptions.AllowedTolerance.ToString(CultureInfo.CurrentCulture);
            txtCopyPasteIterations.Text = ModelMakerOptions.MaxCopyPasteIterations.ToString(CultureInfo.CurrentCulture);

            // Power BI
            _chkCreateFlatFile.Checked = ModelMakerOptions.PowerBITable;
            chkFlatFileReportsOnly.Checked = ModelMakerOptions.PowerBITableReportsOnly;
            chkFlatFileSeparatedTables.Checked = ModelMakerOptions.PowerBITableSeparatedTables;
            // The box is ticked only for OneColumnPerItem. When it is unticked, SaveSettings
            // stores StandardTable, whatever format was stored before.
            chkOneColPerItemPBI.Checked = ModelMakerOptions.PowerBIFormatChosen == PowerBIFormat.OneColumnPerItem;
            chkBoxSingleVariesByColumn.Checked = ModelMakerOptions.PowerBISingleColumnForVariesBy;
            chkSingleValueColumn.Checked = ModelMakerOptions.PowerBISingleValuesColumn;
            chkIncludeAllTimelinesPowerBI.Checked = ModelMakerOptions.IncludeAllTimelinesOnPowerBI;
            // Called directly for the same reason as the FAST options above.
            enableFlatFileOptions();

            // Other
            chkInputsNA.Checked = ModelMakerOptions.AllInputsNA;
            chkFlagAllChanges.Checked = options.FlagAllChanges;
            chkUsePreviewWindow.Checked = ModelMakerOptions.UsePreviewWindow;
            chkAutoPreview.Checked = ModelMakerOptions.AutoCreatePreviewForNewModel;
            chkHideOnReportClick.Checked = ModelMakerOptions.HideOnReportClick;
            chkUseManualCalculation.Checked = ModelMakerOptions.UseManualCalculationInExcel;
            chkAllowExceptionless.Checked = ModelMakerOptions.ReportExceptions;
            chkBalancesStartPeriod0.Checked = options.BalancesStartPeriod0;
            chkOpeningBalancesTogether.Checked = options.OpeningBalancesTogether;
            chkSignSwitchOutsideForBalances.Checked = ModelMakerOptions.BalanceSignSwitchOutsideMainCorkscrew;
            chkMultiTimelineReports.Checked = options.AllReportTimelines;
            chk2Dconstants.Checked = options.TwoDConstantsInTables;
            // The box is ticked only for one enum value, and SaveSettings writes back one of
            // exactly two values depending on the tick.
            chkUseOpenAIForAmy.Checked = ModelMakerOptions.LLMUsedForAmy == LLMToUse.GPT4Turbo;
            chkActualsReport.Checked = ModelMakerOptions.ActualsInputsInReportFormat;
            chkProtectReports.Checked = ModelMakerOptions.ProtectReports;
            chkImportColoursOnReports.Checked = options.ApplyFASTImportFormatToReports;
            chkRemoveUnnecessarySheetRefs.Checked = options.StripUnnecessarySheetRefs;

            // Expert
            chkTimeDuplication.Checked = ModelMakerOptions.DuplicateTimeSheets;
            chkSimpleCalcsInputs.Checked = ModelMakerOptions.AllowSimpleCalcsInputs;
            chkSimpleCalcsReports.Checked = ModelMakerOptions.AllowSimpleCalcsReports;
            chkUseNamedRangesInsteadOfRefs.Checked = ModelMakerOptions.UseNamedRangesIfExist;
            chkNoTableIngredients.Checked = options.DontShowTableIngredientsInABlock;
            chkPlaceholdersInPlace.Checked = ModelMakerOptions.ShowPlaceholdersInPlace;
            chkUseNamedRangesForOBXValues.Checked = ModelMakerOptions.OBXValuesToNamedRange;
            chkTotalsBelowItem.Checked = ModelMakerOptions.RowTotalsBelowNotSeparateBlock;
            chkBlankOutLookBack.Checked = ModelMakerOptions.BlankOutForLookBack;
            chkIncludeErrorDescription.Checked = ModelMakerOptions.ShowExceptionText;

            // Named ranges
            chkNamedRangeAddReportLines.Checked = ModelMakerOptions.AddNamedRangeReportLines;
            chkNamedRangeAddInputs.Checked = ModelMakerOptions.AddNamedRangeInputs;
            chkNamedRangeStandardTime.Checked = ModelMakerOptions.AddNamedRangeStandardTime;
            chkAddNamedRangesTable.Checked = ModelMakerOptions.IncludeTableOfNamedRanges;
            // Three radio buttons come from two flags, and AddNamedRangeAll wins. For example, All
            // false and Some true gives "only selected"; both false gives "no names".
            rdoNamedRangeAll.Checked = ModelMakerOptions.AddNamedRangeAll;
            rdoNamedRangeOnlySelected.Checked = !ModelMakerOptions.AddNamedRangeAll && ModelMakerOptions.AddSomeButNotAllNamedRanges;
            rdoNoNames.Checked = !ModelMakerOptions.AddNamedRangeAll && !ModelMakerOptions.AddSomeButNotAllNamedRanges;
            // Called directly because the radio button's handler may not fire when its state is
            // unchanged.
            enableNamedRangeOptions();
        }

        /// <summary>
        /// Checks the numbers typed, then writes every control back to its setting. A number that
        /// does not read gives a message, selects its box and stores nothing.
        /// </summary>
        internal bool SaveSettings()
        {
            // The short-circuiting || stops at the first box that fails, so the user sees one
            // message and that box gets selected. Every count needs at least 0, and the row size
            // needs at least 1. For example, "-1" for blocks or "2.5" for cases is rejected.
            if (!readWhole(txtSpacingBlocks, 0, out var spacingBlocks) || !readWhole(txtSpacingFormulas, 0, out var spacingFormulas)
                || !readWhole(txtSpacingInput, 0, out var spacingInput) || !readWhole(txtSpacingSections, 0, out var spacingSections)
                || !readWhole(txtSpacingRowSize, 1, out var spacingRowSize) || !readWhole(txtSectionGroup, 0, out var groupingDepth)
                || !readWhole(txtNumberOfScenarios, 0, out var scenarios) || !readWhole(txtNumberOfCases, 0, out var cases)
                || !readWhole(txtCopyPasteIterations, 0, out var iterations))
                return false;
            // Float style accepts a decimal separator and an exponent in the current culture, so
            // "0.001" or "1E-3" reads where "." is the separator. A negative tolerance is
            // rejected.
            if (!double.TryParse(txtTolerance.Text, NumberStyles.Float, CultureInfo.CurrentCulture, out var tolerance) || tolerance < 0)
            {
                rejectNumber(txtTolerance);
                return false;
            }

            // Reached only when every number has read, so no setting is written from a half-valid
            // form.
            var options = ModelMakerOptions.Instance;

            // File
            options.SaveFormat = FileFormats[Math.Max(0, cmbExcelFileType.SelectedIndex)];
            // The two locations default to places worked out at run time, and a new library location
            // forgets the last component folder: each is stored only when the user changed it.
            if (txtTemplate.Text != ModelMakerOptions.ExcelTemplateLocation)
                ModelMakerOptions.ExcelTemplateLocation = txtTemplate.Text;
            if (txtLibraryLocation.Text != ModelMakerOptions.LibraryLocation)
                ModelMakerOptions.LibraryLocation = txtLibraryLocation.Text;
            ModelMakerOptions.RecoveryBackupEnabled = chkRecoveryBackup.Checked;
            // The cast drops any fraction of the box's decimal value.
            ModelMakerOptions.RecoveryBackupInterval = (int)NumericUpDownRecoveryBackup.Value;
            ModelMakerOptions.AllowReportUserName = chkIncludeUserName.Checked;
            ModelMakerOptions.IncludeTemplateFileName = chkIncludeTemplateName.Checked;
            ModelMakerOptions.IncludeOBZFileName = chkIncludeOBXFileName.Checked;
            ModelMakerOptions.IncludeOBXVersion = chkIncludeOBXVersion.Checked;

            // Layout
            options.SpacingBetweenBlocks = spacingBlocks;
            options.SpacingBetweenFormulae = spacingFormulas;
            options.SpacingBetweenInputs = spacingInput;
            options.BlankRowsBeforeSection = spacingSections;
            options.SpacingRowsSmall = _chkSpacingRowsSmall.Checked;
            options.SpacingRowsSize = spacingRowSize;
            options.InsertNameOfFormulaForAllRows = chkFormulaNameAllRows.Checked;
            options.GroupCalcResultBlocks = chkGroupCalculationAndResultBlocks.Checked;
            options.HideGridlines = chkHideGridlines.Checked;
            options.FreezeFrames = chkFreezeFrames.Checked;
            options.DimensionsInSeparateColumn = chkSubscriptsSeparateColumn.Checked;
            options.GroupSections = chkGroupSections.Checked;
            options.SpacerRowsBetweenIngredients = chkIngredientSpace.Checked;
            options.SpacerRowAfterIngredients = chkAfterIngredientsSpace.Checked;
            options.HideUnusedRows = chkHideUnusedRows.Checked;
            options.HideUnusedColumns = chkHideUnusedColumns.Checked;
            options.AutoFitColumns = chkAutoFitColumns.Checked;
            ModelMakerOptions.IncludeNavigationSheet = chkNavigation.Checked;
            ModelMakerOptions.ReportsAtStart = chkReportsAtFront.Checked;
            // Only the one-sheet choice is made here; another stored layout stays unless the box is ticked.
            if (chkCalcsOneSheet.Checked)
                options.CalcSheetLayout = LayoutOption.OneSheet;
            else if (options.CalcSheetLayout == LayoutOption.OneSheet)
                options.CalcSheetLayout = LayoutOption.OneSheetPerGroup;
            ModelMakerOptions.AddBlockTitles = chkBlockTitles.Checked;
            // When neither result button is ticked, the stored result layout stays as it was.
            if (optResultGroup.Checked)
                options.ResultSheetLayout = LayoutOption.OneSheetPerGroup;
            else if (optResultBasic.Checked)
                options.ResultSheetLayout = LayoutOption.OneSheet;
            // The input layout follows the same rule: with neither button ticked, the stored value
            // is kept.
            if (optOneInputSheet.Checked)
                options.InputSheetLayout = LayoutOption.OneSheet;
            else if (_optInputConstSeparate.Checked)
                options.InputSheetLayout = LayoutOption.OneSheetForConstantsOneForSeries;
            ModelMakerOptions.MaximumGroupingDepth = groupingDepth;

            // Text
            options.OpeningBalanceTextPrefix = txtOpeningBalancePre.Text;
            options.ClosingBalanceTextPrefix = txtClosingBalancePre.Text;
            options.OpeningBalanceTextSuffix = txtOpeningBalanceSuff.Text;
            options.ClosingBalanceTextSuffix = txtClosingBalanceSuff.Text;
            ModelMakerOptions.ReportSuffixAnnual = txtReportAnn.Text;
            ModelMakerOptions.ReportSuffixSemiAnnual = txtReportSemi.Text;
            ModelMakerOptions.ReportSuffixQuarterly = txtReportQly.Text;
            options.ActualsSuffix = textBox1.Text;
            options.ForecastSuffix = textBox2.Text;

            // FAST
            options.FastBlockStructure = _chkFASTBlockStructure.Checked;
            options.FastExportColour = chkFASTColorExportedFormulas.Checked;
            options.FastImportColour = chkFASTColorImporting.Checked;
            // The swatches' colours are converted back to red, green and blue only; a colour that
            // was opaque on load keeps its values when saved.
            options.ExportFormulaColor = toSheetColour(chkFASTColorExportedFormulas_label.BackColor);
            options.ImportFormulaColor = toSheetColour(chkFASTColorImporting_label.BackColor);
            options.FastSpacesBetweenArguments = chkFASTSpacesBetweenArguments.Checked;
            options.FastColourCounterFlowsGrey = chkFASTColourCounterflows.Checked;
            options.FastRowTotals = chkFASTTotalsColumn.Checked;
            options.FastLiveLabels = chkFASTLiveLabels.Checked;
            options.FASTPyramidStructure = chkFASTPyramidStructure.Checked;
            options.FASTRowAnchorAllLinks = chkFASTRowAnchorAllLinks.Checked;
            options.EnforceOneFormulaPerBlock = chkEnforceSingleFormulaPerBlock.Checked;
            ModelMakerOptions.ApplyFASTNumberFormatsAndColours = chkFASTFormatOverride.Checked;
            options.FAST7RowBalances = chk7LineBalance.Checked;

            // Scenarios
            options.VBAMacroFile = txtMCFile.Text;
            options.AddVBA = _chkAddVBA.Checked;
            options.NumberOfInputScenarios = scenarios;
            options.NumberOfInputCases = cases;
            options.ScenariosForAllInputs = chkScenariosAll.Checked;
            ModelMakerOptions.AllowedTolerance = tolerance;
            ModelMakerOptions.MaxCopyPasteIterations = iterations;

            // Power BI
            ModelMakerOptions.PowerBITable = _chkCreateFlatFile.Checked;
            ModelMakerOptions.PowerBITableReportsOnly = chkFlatFileReportsOnly.Checked;
            ModelMakerOptions.PowerBITableSeparatedTables = chkFlatFileSeparatedTables.Checked;
            // Writes one of only two formats: a ticked box stores OneColumnPerItem and an unticked
            // box stores StandardTable.
            ModelMakerOptions.PowerBIFormatChosen = chkOneColPerItemPBI.Checked ? PowerBIFormat.OneColumnPerItem : PowerBIFormat.StandardTable;
            ModelMakerOptions.PowerBISingleColumnForVariesBy = chkBoxSingleVariesByColumn.Checked;
            ModelMakerOptions.PowerBISingleValuesColumn = chkSingleValueColumn.Checked;
            ModelMakerOptions.IncludeAllTimelinesOnPowerBI = chkIncludeAllTimelinesPowerBI.Checked;

            // Other
            ModelMakerOptions.AllInputsNA = chkInputsNA.Checked;
            options.FlagAllChanges = chkFlagAllChanges.Checked;
            ModelMakerOptions.UsePreviewWindow = chkUsePreviewWindow.Checked;
            ModelMakerOptions.AutoCreatePreviewForNewModel = chkAutoPreview.Checked;
            ModelMakerOptions.HideOnReportClick = chkHideOnReportClick.Checked;
            ModelMakerOptions.UseManualCalculationInExcel = chkUseManualCalculation.Checked;
            ModelMakerOptions.ReportExceptions = chkAllowExceptionless.Checked;
            options.BalancesStartPeriod0 = chkBalancesStartPeriod0.Checked;
            options.OpeningBalancesTogether = chkOpeningBalancesTogether.Checked;
            ModelMakerOptions.BalanceSignSwitchOutsideMainCorkscrew = chkSignSwitchOutsideForBalances.Checked;
            options.AllReportTimelines = chkMultiTimelineReports.Checked;
            options.TwoDConstantsInTables = chk2Dconstants.Checked;
            ModelMakerOptions.LLMUsedForAmy = chkUseOpenAIForAmy.Checked ? LLMToUse.GPT4Turbo : LLMToUse.Claude;
            ModelMakerOptions.ActualsInputsInReportFormat = chkActualsReport.Checked;
            ModelMakerOptions.ProtectReports = chkProtectReports.Checked;
            options.ApplyFASTImportFormatToReports = chkImportColoursOnReports.Checked;
            options.StripUnnecessarySheetRefs = chkRemoveUnnecessarySheetRefs.Checked;

            // Expert
            ModelMakerOptions.DuplicateTimeSheets = chkTimeDuplication.Checked;
            ModelMakerOptions.AllowSimpleCalcsInputs = chkSimpleCalcsInputs.Checked;
            ModelMakerOptions.AllowSimpleCalcsReports = chkSimpleCalcsReports.Checked;
            ModelMakerOptions.UseNamedRangesIfExist = chkUseNamedRangesInsteadOfRefs.Checked;
            options.DontShowTableIngredientsInABlock = chkNoTableIngredients.Checked;
            ModelMakerOptions.ShowPlaceholdersInPlace = chkPlaceholdersInPlace.Checked;
            ModelMakerOptions.OBXValuesToNamedRange = chkUseNamedRangesForOBXValues.Checked;
            ModelMakerOptions.RowTotalsBelowNotSeparateBlock = chkTotalsBelowItem.Checked;
            ModelMakerOptions.BlankOutForLookBack = chkBlankOutLookBack.Checked;
            ModelMakerOptions.ShowExceptionText = chkIncludeErrorDescription.Checked;

            // Named ranges: "all" adds every name; "only selected" the kinds ticked; "none" no name at all.
            ModelMakerOptions.AddNamedRangeAll = rdoNamedRangeAll.Checked;
            // With "no names" chosen, the three kind flags are cleared even if their boxes are
            // still ticked. With "all" or "only selected", each tick is stored as it stands, so a
            // later switch to "only selected" shows the same choices.
            ModelMakerOptions.AddNamedRangeReportLines = !rdoNoNames.Checked && chkNamedRangeAddReportLines.Checked;
            ModelMakerOptions.AddNamedRangeInputs = !rdoNoNames.Checked && chkNamedRangeAddInputs.Checked;
            ModelMakerOptions.AddNamedRangeStandardTime = !rdoNoNames.Checked && chkNamedRangeStandardTime.Checked;
            // The table-of-names flag is stored whichever radio button is chosen.
            ModelMakerOptions.IncludeTableOfNamedRanges = chkAddNamedRangesTable.Checked;
            // True lets the OK handler leave the dialog result alone so the dialog closes.
            return true;
        }

        /// <summary>
        /// Setting the form's DialogResult to None keeps the modal dialog open, leaving the user on
        /// the box that rejectNumber selected.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            // The OK button closes the dialog by its DialogResult unless a number does not read.
            if (!SaveSettings())
                DialogResult = DialogResult.None;
        }

        /// <summary>
        /// The folder dialog opens at the path in the box. The box changes only on OK; whether the
        /// new location is stored is decided later in SaveSettings.
        /// </summary>
        private void btnBrowseLibraryLocation_Click(object sender, EventArgs e)
        {
            using (var dialog = new FolderBrowserDialog { SelectedPath = txtLibraryLocation.Text, Description = "Components library" })
            {
                if (dialog.ShowDialog(this) == DialogResult.OK)
                    txtLibraryLocation.Text = dialog.SelectedPath;
            }
        }

        /// <summary>
        /// Shared by the template and macro-file browse buttons, with the file filter passed in by
        /// each caller.
        /// </summary>
        private void browseFile(TextBox target, string filter)
        {
            // CheckFileExists lets the user pick only a file that exists. The current text is
            // offered as the starting file name.
            using (var dialog = new OpenFileDialog { Filter = filter, FileName = target.Text, CheckFileExists = true })
            {
                // The starting folder is set only when the current text names an existing file;
                // otherwise the dialog picks its own start folder.
                if (File.Exists(target.Text))
                    dialog.InitialDirectory = Path.GetDirectoryName(target.Text);
                if (dialog.ShowDialog(this) == DialogResult.OK)
                    target.Text = dialog.FileName;
            }
        }

        /// <summary>
        /// The dialog opens on the swatch's current colour, and the swatch changes only on OK.
        /// </summary>
        private void chooseColour(ColorDialog dialog, Label swatch)
        {
            dialog.Color = swatch.BackColor;
            if (dialog.ShowDialog(this) == DialogResult.OK)
                swatch.BackColor = dialog.Color;
        }

        /// <summary>
        /// The settings are exported as the XML that ModelMakerOptions writes and reads.
        /// </summary>
        private void mnuExportSettings_Click(object sender, EventArgs e)
        {
            // Export first stores the dialog's current values through SaveSettings, so the file
            // matches what the controls show. If a number does not read, nothing is exported.
            if (!SaveSettings())
                return;
            using (var dialog = new SaveFileDialog { Filter = "Settings (*.xml)|*.xml", FileName = "Options.xml" })
            {
                if (dialog.ShowDialog(this) == DialogResult.OK)
                    ModelMakerOptions.Instance.ExportAsXML("Options").Save(dialog.FileName);
            }
        }

        private void mnuImportSettings_Click(object sender, EventArgs e)
        {
            using (var dialog = new OpenFileDialog { Filter = "Settings (*.xml)|*.xml", CheckFileExists = true })
            {
                if (dialog.ShowDialog(this) != DialogResult.OK)
                    return;
                // Reading the XML stores each setting it holds.
                new ModelMakerOptions(XElement.Load(dialog.FileName));
                // Refreshes every control from the newly stored settings; any unsaved edits in the
                // dialog are replaced.
                ShowSettings();
            }
        }

        private void mnuResetToDefaults_Click(object sender, EventArgs e)
        {
            // Asks first because the reset takes effect on the stored settings at once, before OK
            // or Cancel. Text is the form's caption, used as the title of the message box.
            if (MessageBox.Show(this, "Reset every option to its default?", Text, MessageBoxButtons.OKCancel, MessageBoxIcon.Question) != DialogResult.OK)
                return;
            ModelMakerOptions.Instance.ResetToDefault();
            // Like import, this overwrites the controls and any unsaved edits with the reset
            // values.
            ShowSettings();
        }

        /// <summary>
        /// The two FAST colour boxes can be used only with the FAST block structure ticked; their
        /// swatch labels stay enabled.
        /// </summary>
        private void enableFASTBlockOptions()
        {
            var on = _chkFASTBlockStructure.Checked;
            chkFASTColorExportedFormulas.Enabled = on;
            chkFASTColorImporting.Enabled = on;
        }

        /// <summary>
        /// The six Power BI boxes can be used only when the flat-file box is ticked.
        /// </summary>
        private void enableFlatFileOptions()
        {
            var on = _chkCreateFlatFile.Checked;
            foreach (var box in new[] { chkFlatFileReportsOnly, chkFlatFileSeparatedTables, chkOneColPerItemPBI, chkBoxSingleVariesByColumn, chkSingleValueColumn, chkIncludeAllTimelinesPowerBI })
                box.Enabled = on;
        }

        /// <summary>
        /// The three name-kind boxes can be used only under "only selected". This radio button's
        /// CheckedChanged fires both when it gains and when it loses the check, so choosing either
        /// of the other two buttons also disables the boxes.
        /// </summary>
        private void enableNamedRangeOptions()
        {
            var on = rdoNamedRangeOnlySelected.Checked;
            chkNamedRangeAddReportLines.Enabled = on;
            chkNamedRangeAddInputs.Enabled = on;
            chkNamedRangeStandardTime.Enabled = on;
        }

        /// <summary>
        /// Integer style allows surrounding white space and a leading sign but no separators or
        /// decimals. For example, " 3 " reads as 3, while "1,000" and "2.0" fail. On a value below
        /// the minimum, the out value still holds the parsed number, but the false result makes
        /// SaveSettings stop.
        /// </summary>
        private bool readWhole(TextBox box, int minimum, out int value)
        {
            if (int.TryParse(box.Text, NumberStyles.Integer, CultureInfo.CurrentCulture, out value) && value >= minimum)
                return true;
            rejectNumber(box);
            return false;
        }

        /// <summary>
        /// After the warning, the box's tab page is brought to the front so the box is visible when
        /// it takes focus. Selecting all of its text lets the user type over it.
        /// </summary>
        private void rejectNumber(TextBox box)
        {
            MessageBox.Show(this, $"'{box.Text}' is not a valid number here.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            if (findTabPage(box) is TabPage page)
                TabControl1.SelectedTab = page;
            box.Focus();
            box.SelectAll();
        }

        /// <summary>
        /// Walks up the parent chain to the nearest TabPage and returns null when there is none,
        /// which the pattern test in rejectNumber skips.
        /// </summary>
        private static Control findTabPage(Control control)
        {
            while (control != null && !(control is TabPage))
                control = control.Parent;
            return control;
        }

        /// <summary>
        /// FromArgb with three parts always gives full alpha, so any transparency in the stored
        /// colour is dropped.
        /// </summary>
        private static System.Drawing.Color toDrawingColour(SpreadsheetGear.Color colour) => System.Drawing.Color.FromArgb(colour.R, colour.G, colour.B);

        /// <summary>
        /// The reverse conversion also carries only red, green and blue, so an opaque colour
        /// survives a load and save round trip unchanged.
        /// </summary>
        private static SpreadsheetGear.Color toSheetColour(System.Drawing.Color colour) => SpreadsheetGear.Color.FromArgb(colour.R, colour.G, colour.B);
    }
}
