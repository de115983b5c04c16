/*
 * Holds the field declarations for a Windows Forms options dialog and releases its component
 * container when the form is disposed. The fields are tab pages, group boxes, check boxes, radio
 * buttons, text boxes, labels, buttons, a numeric up-down, two colour dialogs and a context menu
 * with its items. Fields marked internal can be read and set by any code in the same assembly.
 * Fields marked private, or with no modifier, are reachable only from within this class. Dispose
 * frees the container first and then hands off to the base Form disposal.
 */
using System.Windows.Forms;
using FenbeRo;
using Parser;

namespace ModelMaker
{
    public partial class Options : Form
    {
        /// <summary>
        /// Component container that Dispose releases; it can be null, and Dispose checks for that
        /// before using it.
        /// </summary>
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Tab control whose pages are the TabPage fields below; the fields only declare the
        /// controls, and nothing here adds them to the form.
        /// </summary>
        internal TabControl TabControl1;
        internal TabPage TabFile;
        internal TabPage TabLayout;
        internal TabPage TabOther;
        /// <summary>
        /// The underscore-prefixed buttons and check boxes are private, so only code inside this
        /// class can attach handlers to them or change them.
        /// </summary>
        private Button _btnCancel;
        private Button _btnOK;
        internal GroupBox GroupBox2;
        internal ComboBox cmbExcelFileType;
        internal TextBox txtTemplate;
        private Button _btnBrowseTemplate;
        internal Label Label3;
        internal Label Label5;
        private Button _btnHelp;
        internal GroupBox GroupBox3;
        internal GroupBox GroupBox5;
        internal TextBox txtSpacingBlocks;
        internal TextBox txtSpacingFormulas;
        internal TextBox txtSpacingInput;
        internal Label Label13;
        internal Label Label14;
        internal Label Label16;
        internal CheckBox chkFormulaNameAllRows;
        internal CheckBox chkGroupCalculationAndResultBlocks;
        internal TabPage TabText;
        internal Label Label21;
        internal TextBox txtOpeningBalancePre;
        internal TextBox txtClosingBalancePre;
        internal Label Label19;
        internal TabPage TabFAST;
        internal CheckBox chkFASTColorExportedFormulas;
        internal CheckBox chkFASTColorImporting;
        internal CheckBox chkFASTSpacesBetweenArguments;
        /// <summary>
        /// A field with no access modifier is private by C# default, the same as the explicitly
        /// private fields.
        /// </summary>
        CheckBox _chkFASTBlockStructure;
        internal CheckBox chkFASTColourCounterflows;
        internal CheckBox chkFreezeFrames;
        internal GroupBox GroupBox7;
        /// <summary>
        /// Radio buttons exclude each other only within the same container, so which ones form a
        /// group depends on the parent each is placed in, not on the order declared here.
        /// </summary>
        internal RadioButton optResultGroup;
        internal RadioButton optResultBasic;
        internal TabPage TabMonteCarlo;
        internal GroupBox GroupBox8;
        internal Label Label25;
        internal TextBox txtMCFile;
        Button _btnMCFile;
        CheckBox _chkAddVBA;
        internal CheckBox chkFASTTotalsColumn;
        internal CheckBox chkFASTLiveLabels;
        internal CheckBox chkFASTPyramidStructure;
        internal CheckBox chkFASTRowAnchorAllLinks;
        internal CheckBox chkEnforceSingleFormulaPerBlock;
        internal TextBox txtSpacingRowSize;
        CheckBox _chkSpacingRowsSmall;
        internal CheckBox chkHideGridlines;
        internal CheckBox chkInputsNA;
        internal CheckBox chkFlagAllChanges;
        internal CheckBox chkSubscriptsSeparateColumn;
        internal CheckBox chkIngredientSpace;
        internal Label Label1;
        internal TextBox txtLibraryLocation;
        private Button _btnBrowseLibraryLocation;
        internal CheckBox chkAfterIngredientsSpace;
        internal CheckBox chkHideUnusedRows;
        internal CheckBox chkFASTFormatOverride;
        /// <summary>
        /// Declared private by default, unlike the neighbouring option radio buttons, which are
        /// internal.
        /// </summary>
        RadioButton _optInputConstSeparate;
        internal CheckBox chk7LineBalance;
        internal TextBox txtClosingBalanceSuff;
        internal TextBox txtOpeningBalanceSuff;
        internal Label Label4;
        internal Label Label2;
        internal CheckBox chkGroupSections;
        /// <summary>
        /// Internal despite the underscore prefix that the private buttons use, so code elsewhere
        /// in the assembly can reach this button.
        /// </summary>
        internal Button _btnManage;
        internal CheckBox chkRemoveUnnecessarySheetRefs;
        internal Label Label8;
        /// <summary>
        /// Fully qualified, but it names the same NumericUpDown type the System.Windows.Forms using
        /// already brings in.
        /// </summary>
        internal System.Windows.Forms.NumericUpDown NumericUpDownRecoveryBackup;
        internal CheckBox chkRecoveryBackup;
        internal CheckBox chkHideOnReportClick;
        internal CheckBox chkUsePreviewWindow;
        internal Label Label9;
        internal CheckBox chkUseManualCalculation;
        internal CheckBox chkAllowExceptionless;
        internal Label lblNumberOfScenarios;
        internal TextBox txtNumberOfScenarios;
        internal CheckBox chkAutoFitColumns;
        internal CheckBox chkBalancesStartPeriod0;
        internal CheckBox chkNavigation;
        internal CheckBox chkOpeningBalancesTogether;
        TabPage TabPowerBI;
        internal CheckBox chkBoxSingleVariesByColumn;
        internal CheckBox chkOneColPerItemPBI;
        internal CheckBox chkFlatFileSeparatedTables;
        internal CheckBox chkFlatFileReportsOnly;
        CheckBox _chkCreateFlatFile;
        internal CheckBox chkSingleValueColumn;
        internal CheckBox chkSignSwitchOutsideForBalances;
        internal CheckBox chkIncludeAllTimelinesPowerBI;
        internal Label label10;
        internal TextBox txtTolerance;
        internal Label label6;
        internal TextBox txtCopyPasteIterations;
        internal CheckBox chkIncludeUserName;
        internal Label label11;
        internal CheckBox chk2Dconstants;
        internal RadioButton optOneInputSheet;
        /// <summary>
        /// Two separate colour dialogs are declared, so each one can keep its own chosen colour
        /// between openings.
        /// </summary>
        ColorDialog colorDialog1;
        /// <summary>
        /// Declared as Label, not CheckBox, even though the name starts with chk.
        /// </summary>
        Label chkFASTColorImporting_label;
        Label chkFASTColorExportedFormulas_label;
        ColorDialog colorDialog2;
        internal TextBox txtSpacingSections;
        internal Label label12;
        internal CheckBox chkMultiTimelineReports;
        internal CheckBox chkAutoPreview;
        internal GroupBox grpInfo;
        internal CheckBox chkIncludeTemplateName;
        internal CheckBox chkIncludeOBXFileName;
        internal CheckBox chkIncludeOBXVersion;
        internal CheckBox chkNoTableIngredients;

        /// <summary>
        /// Readonly, so it can be assigned only in a field initializer or in a constructor of this
        /// class; no such assignment appears here.
        /// </summary>
        readonly IProject project;
        TabPage TabExpert;
        internal CheckBox checkBox3;
        internal CheckBox chkTimeDuplication;
        internal CheckBox chkSimpleCalcsInputs;
        internal CheckBox chkSimpleCalcsReports;
        internal CheckBox chkUseNamedRangesInsteadOfRefs;
        GroupBox groupBox4;
        internal Label label18;
        internal Label label17;
        internal Label label15;
        internal TextBox txtReportQly;
        internal TextBox txtReportSemi;
        internal TextBox txtReportAnn;
        GroupBox groupBox1;
        internal CheckBox chkTotalsBelowItem;
        internal CheckBox chkBlankOutLookBack;
        internal CheckBox chkIncludeErrorDescription;
        TabPage tabPage1;
        GroupBox groupBox6;
        /// <summary>
        /// Private radio buttons, reachable only inside this class, unlike the internal check boxes
        /// around them.
        /// </summary>
        RadioButton rdoNoNames;
        internal CheckBox chkNamedRangeAddReportLines;
        RadioButton rdoNamedRangeAll;
        internal CheckBox chkNamedRangeAddInputs;
        RadioButton rdoNamedRangeOnlySelected;
        internal CheckBox chkNamedRangeStandardTime;
        internal CheckBox chkAddNamedRangesTable;
        internal CheckBox chkPlaceholdersInPlace;
        internal CheckBox chkReportsAtFront;
        internal CheckBox chkUseNamedRangesForOBXValues;
        Button _btnUseDefaultColors;
        internal CheckBox chkBlockTitles;
        internal GroupBox groupBox9;
        internal TextBox txtSectionGroup;
        /// <summary>
        /// Context menu whose items are the import, export and reset entries and the separator
        /// declared next; declaring them does not add them to the menu.
        /// </summary>
        System.Windows.Forms.ContextMenuStrip mnuManage;
        System.Windows.Forms.ToolStripMenuItem mnuImportSettings;
        System.Windows.Forms.ToolStripMenuItem mnuExportSettings;
        System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
        System.Windows.Forms.ToolStripMenuItem mnuResetToDefaults;
        internal CheckBox chkUseOpenAIForAmy;
        internal CheckBox chkActualsReport;
        internal TextBox txtNumberOfCases;
        internal Label label7;
        internal GroupBox groupBox10;
        internal TextBox textBox1;
        internal TextBox textBox2;
        internal CheckBox chkCalcsOneSheet;
        internal CheckBox chkProtectReports;
        internal CheckBox chkScenarioSelector;
        internal CheckBox chkImportColoursOnReports;
        internal CheckBox chkScenariosAll;
        internal CheckBox chkHideUnusedColumns;

        /// <summary>
        /// Marks the method as non-user code, so the debugger steps over it when Just My Code is
        /// enabled.
        /// </summary>
        [System.Diagnostics.DebuggerNonUserCode()]
        protected override void Dispose(bool disposing)
        {
            // The try/finally makes base.Dispose run even if disposing the components throws.
            try
            {
                // disposing is false when the call comes from the finalizer, and other managed
                // objects must not be touched then, so the container is released only on an
                // explicit Dispose.
                if (disposing && components != null)
                {
                    // Disposing the container disposes every component that was added to it.
                    components.Dispose();
                }
            }
            finally
            {
                // Lets Form release its own resources and window handle; leaving this out would
                // leak the handle.
                base.Dispose(disposing);
            }
        }
    }
}
