''' <summary>
''' Global values that we use to named various things.
''' </summary>
Public NotInheritable Class GlobalConstants
    ''' <summary>
    ''' Every member is shared or constant, so an instance holds no state of its own.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Public Const values are copied into each assembly that uses them when that assembly is
    ''' built. So changing a constant here means rebuilding those assemblies too.
    ''' </summary>
    Public Const OBXComponentsDirectoryName As String = "OBX components"
    ''' <summary>
    ''' This ends in the current model extension, calmeToFileExtension.
    ''' </summary>
    Public Const DefaultTemplateName As String = "basic project finance model.obz" ' this is the default model name is no model selected.
    ''' <summary>
    ''' This starts with the same text as TemplateInputSheetName, but it can be changed through
    ''' SingleInputSheetName. The constant keeps "InpS".
    ''' </summary>
    Private Shared _singleInputSheetName As String = "InpS"
    Public Const ExampleInputRow As String = "ExampleInputRow"
    Public Const SensitivityInputRange As String = "SensitivityInputs" ' defines the named range for inputs that change between sensitivities
    Public Const InputChanges As String = "InputChanges" ' this forms part of a named range that identifies changes in sensitivities
    Public Const FirstDifferenceCell As String = "FirstDifferenceCell" ' this forms part of a named range that identifies changes in sensitivities
    Public Const LabelCell As String = "Label" ' this forms part of a named range describing the row
    Public Const MasterCHKSheetNamedRange As String = "MasterCHK"
    Public Const MasterALERTSheetNamedRange As String = "MasterALERT"

    Public Const AxisHiddenNameName As String = "__mmTimeAxis" ' this is a hidden set of cells that hold the time axis in a currently not selected scenario.
    Public Const Constants As String = "Constants" ' this containces constants.
    Public Const scenario As String = "scenario" ' this is the name of the generic scenario
    Public Const CaseActive As String = "CASE_ACTIVE"
    Public Const CaseComparison As String = "CASE_COMPARISON"
    Public Const ScenarioPointer As String = "ScenarioPointer" ' the row constant that points to the row that contains the scenario.
    Public Const TimeRow As String = "TimeRow"
    Public Const Totals As String = "Totals"
    Public Const Units As String = "Units"
    Public Const FirstTime As String = "FirstTime"
    Public Const FirstRow As String = "FirstRow"
    Public Const calmeToFileExtension As String = ".obz"
    Public Const calmeToModuleExtension As String = ".obc"
    Public Const calmeToOldFileExtension As String = ".obx"
    Public Const calmeToOldModuleExtension As String = ".obm"
    ''' <summary>
    ''' This is a wildcard pattern, not a real extension. It matches the current and old model
    ''' and module extensions, and also ".obr" report components.
    ''' </summary>
    Public Const calmeToFileGeneralExtension As String = ".ob*"
    Public Const calmeToFileTempExtension As String = ".tmp"

    Public Const ExcelLinkFunction As String = "ExcelLink" ' the global name that is used to link to the Excel functions.
    ''' <summary>
    ''' This is the upper-case twin of ExcelLinkFunction, so the two must stay spelled alike.
    ''' </summary>
    Public Const ExcelLinkFunctionUpper As String = "EXCELLINK" ' the global name that is used to link to the Excel functions.

    ' this tells users that the offfset to the function is to use the value of the arguments this number of periods away to get the value
    Public Const GMeLagAll As String = "ME LAG ALL" ' this tells users that the offfset to the function is to use the value of the arguments lagAll periods away to get the value
    Public Const GMeLag1 As String = "ME LAG 1" ' this tells users that the offfset to the function is to use the value of the arguments lag1 periods away to get the value
    Public Const GMeFwd1 As String = "ME FWD 1" ' this tells users that the offfset to the function is to use the value of the arguments fwd1 periods away to get the value
    ''' <summary>
    ''' This includes the opening parenthesis, so it matches a call of the function and not just
    ''' its name.
    ''' </summary>
    Public Const OBXValuesFunction As String = "OBXValues(" ' this signifies the OBXValues function that we write into the Excel output.

    Public Const GMeOpening As String = "ME OPENING" ' identifies the offset value that refers to the preceding balance in the same function
    Public Const GOpeningBalance As String = "BEG" ' the standard lablei suffix for a beginning balance sheet item
    Public Const StandardPOSSuffix As String = "POS"  ' identifies a parameter that tells the function to use the tranposition column for the lookup position value.
    Public Const GSpecificAxis As String = "SPECIFIC AXIS" ' this tells a function to loook at a different axis as defined by a suffix in a primary axis variable.
    Public Const GValueEarlierColumn As String = "EARLIER COLUMN" ' this tells the function to look up the value in a earlier column off set in the same row as before
    Public Const GValueLaterColumn As String = "LATER COLUMN" ' this tells the function to look up the value in a later column off set in the same row as before

    ' Key words we output to Excel for display purposes
    Public Const BEGNoArguments As String = "BEG()" ' the BEG function when used, has no arguments when writing to the OutputWriter
    ''' <summary>
    ''' This uses the same "!!" separator as NonPrimaryAxisSuffix. "BEG" is the same text as
    ''' GOpeningBalance and the start of BEGNoArguments.
    ''' </summary>
    Public Const OpeningBalanceVariableSuffix As String = "!!BEG" ' indicates an opening balance variable
    Public Const gcClosingBalance As String = "[CLOSING]" ' this goes with the [LOOKUP] function to indicate that we are using the end periods for all period lookups.

    'functions that don't have a parenthesis
    Public Const GFinalValue As String = "FINALVALUE" ' instructs a function to return the last value in the sequence
    Public Const GAllValues As String = "ALLVALUES" ' instructs a function to return all the values in a sequence
    Public Const GArrayValues As String = "ARRAYVALUES" ' instructs a function to return all the values in a sequence that can be put into an array
    Public Const GElementName As String = "ELEMENTNAME" ' instructs a function to return the element name in an array
    Public Const NonPrimaryAxisSuffix As String = "!!AXIS" ' the standard suffix used for non primary axes

    ' internal function names
    Public Const LookUpFunction As String = "LOOKUP"
    Public Const selectFunction As String = "SELECT"
    Public Const IntersectFunction As String = "INTERSECT"
    Public Const SumOfAboveFormula As String = "<SUM OF ABOVE>" ' this identifies triggers the totalling system to put in a [sum(above)] function.

    ' constant names that relate to the model as a whole
    Public Const ActiveScenarioName As String = "Active Scenario" ' this is the constant name for the active scenario being shown
    Public Const DashboardName As String = "Dashboard" ' indicates the dashboard sheet name
    Public Const CompressionGroupName As String = "Model timelines" ' the top level group that holds the model background all the time
    Public Const ConstantsInputSheetName As String = "InpC" ' indicates the sheet that holds the model constants, some of which are output by the input processor
    ''' <summary>
    ''' This is the same text as the default of SingleInputSheetName.
    ''' </summary>
    Public Const TemplateInputSheetName As String = "InpS" ' indicates the sheet that holds simple model constants in a key factor model
    Public Const TableInputSheetName As String = "InpT" 'indicates the sheet for extended constants that set up values for all the periods in the model; usually indexed using the time axis
    Public Const ModelConstantSectionName As String = "Model Constants" ' indicates the section in the Constants sheet that holds the model fundamentals
    Public Const HeadersGroupName As String = "Headers" ' this is the title of the group that is used to hold all the titles and such like at the top of a sheet; Used by CheckObsolete
    Public Const SingleCalcSheetName As String = "Calculations"
    Public Const SingleTableCalcSheetName As String = "Calculations Table"
    Public Const SingleResultSheetName As String = "Results"
    Public Const SingleTableResultSheetName As String = "Results Table"
    Public Const PBItableSheetName As String = "PowerBi table"
    ' example section names
    Public Const ChartGroupName As String = "CHARTS" ' this is the new top level group that holds the charts
    Public Const OptimisationGroupName As String = "Optimisation" ' this gives the solution set
    Public Const HistoricSectionForSolving As String = "Historics" ' this gives the section where historic stuff is kept (Actuals LTM and Forecasts)
    Public Const ActualsGroupName As String = "Actuals" ' this gives the section where the historic data is put
    ' array dimensions

    Public Const GMaxColumnsExcel2007 As Integer = 16350 ' don't go past Column XDV
    ''' <summary>
    ''' The 2007 format allows 1,048,576 rows, so this limit stops 48,576 rows short.
    ''' </summary>
    Public Const GMaxRowsExcel2007 As Integer = 1000000 ' don't go past 1000000
    ''' <summary>
    ''' Excel rejects sheet names longer than 31 characters.
    ''' </summary>
    Public Const GMaxSheetNameLength As Integer = 31
    Public Const VariableNodeLeftPadding As Integer = 3 ' this is the standard offset beyond the first level major groups
    Public Const TopLevelGroupNodeLeftPadding As Integer = 3 ' this is the standard offset beyond the first level major groups
    Public Const SubGroupNodeLeftPadding As Integer = 1 ' this is the standard offset for subgroups

    ' time dimension variables
    Public Const LastSecondaryAxisPeriodFlag As String = "Last secondary axis period flag"
    Public Const PrimaryAxisPeriodFlag As String = "Primary axis period flag"
    Public Const PrimaryAxisPeriodFlagDate As String = "Primary axis period flag beginning date"
    Public Const LastSecondaryAxisPeriodFlagDate As String = "Last secondary axis period flag date"

    ' check and alert node constants
    Public Const CheckUnitTextUpper As String = "CHECK" ' indicates the text for check variables
    Public Const AlertUnitTextUpper As String = "ALERT" ' indicates the text for alert variables

    'pivot table function
    Public Const PivotTableAt As String = "PIVOTTABLEAT"
    Public Const BalanceSheetImbalanceVariable As String = "Balance sheet imbalance" ' indicates a variable that holds the balance sheet imbalance

    ' the time parameters section
    Public Const TimeParametersSection As String = "Time.Parameters"
    Public Const DurationInputName As String = "DURATION"
    Public Const TimePeriodInputName As String = "TIME PERIOD"
    Public Const StartDateInputName As String = "START DATE"
    Public Const UseHybridTimelineInputName As String = "USE HYBRID TIMELINE"

    ' default scenario names and comparison cases
    Public Const Scenarios As String = "Scenarios"

    Public Const OtherInputGroupName As String = "Other"


    ' some list of names
    Public Const ListOfNamesSheet As String = "Named ranges"

    ' define special character maximums
    Public Const GMaxNamedRangeNameLength As Integer = 255


    ' define some external URLs to support the model
    Public Const DocumentationURL As String = "documentation/"

    ' define some special formula components
    Public Const ThisCell As String = "THISCELL" ' tells a function to look at its own cell and only use that value.

    Public Const ImportedModuleDefaultName As String = "Imported" ' the default name for the new module group on import

    ' PowerBi set of functions.
    Public Const PowerBiSourceTable As String = "tbl_PowerBiSourceTable" ' this will be the table that holds the data along the entire timeAxis
    Public Const PowerBITableAllScenarios As String = "tbl_PowerBiTableAllScenarios" ' this will be the table that holds all the scenarios

    ' report component extensions. Report Component is .obr
    Public Const calmeToReportComponentExtensions As String = ".obr"
    Public Const BaseReportSuffix As String = "base" ' if remappping groups then identify a base report in the source library
    Public Const OutflowMinusLabel As String = "less" ' this is used to compute the label for minus items.
    Public Const CopyNodeSuffix As String = "_copy"
    Public Const PasteNodeSuffix As String = "_paste"
    Public Const TimeVariableName As String = "Time" ' this is a system always available variable in a model
    Public Const MacroSolverSubName As String = "MasterSolve"
    Public Const CalmetoHomePage As String = "https://www.finplanner.example/"
    Public Const DefaultMacroSolverFile As String = "basic solver.bas"

    Public Const AlternateTimeBaseNameStart As String = "Summary" ' this is the name that any time bases must start with to be seen as an alternate time base.
    Public Const FormulaReplacePrefix As String = "obxXLOnlyFn"
    ''' <summary>
    ''' FormulaReplacePrefix and the two user-change style names below also begin with "obx". So
    ''' any test on this prefix matches them as well.
    ''' </summary>
    Public Const NamedRangePrefix As String = "obx" ' all named ranges must start with this
    Public Const OverallCheckVarName As String = "Checks breached any period"
    Public Const OverallAlertVarName As String = "Alerts breached any period"
    Public Const OverallAlertVarNameArray As String = "Alerts breached any period by array element"
    Public Const NamedRangeUserChangesNewModified As String = "obxUserGreen"  ' this is the name of the cell style for inputs that have been added or modified by the user
    Public Const NamedRangeUserChangesDeleted As String = "obxUserRed" ' the name of the cell style for inputs that have been removed by the user

    ' some specific names
    Public Const LastActualsDateInputName As String = "Last actuals date"
    Public Const FirstForecastDateName As String = "First forecast date"


    ' excel separators
    Public Shared Property ExcelUsingSystemSeparators As Boolean? ' set this so that we can only do something once
    Public Shared Property RowCapLetter As Char ' when replacing Excel separators with these letters
    Public Shared Property ColCapLetter As Char ' when replacing Excel separators with these letters

    ' lengths to set the column width
    Public Const MinColumnWidthForAutoFit As Double = 14
    Public Const LabelColumnName As String = "Label"

    ''' <summary>
    ''' ReadOnly fixes only the array reference. Callers can still overwrite its elements.
    ''' </summary>
    Public Shared ReadOnly GCurrencySymbols As Char() = {"$"c, "£"c, "€"c}
    ''' <summary>
    ''' These colours are Friend, so only this assembly can see them.
    ''' </summary>
    Friend Shared ReadOnly MidGrey As SpreadsheetGear.Color = SpreadsheetGear.Color.FromArgb(128, 128, 128)
    Friend Shared ReadOnly InputDifferenceOrange As SpreadsheetGear.Color = SpreadsheetGear.Color.FromArgb(255, 204, 0)

    ' indicates the sheet that holds simple model constants in a key factor model
    Public Shared Property SingleInputSheetName As String
        Get
            Return _singleInputSheetName
        End Get
        Set(value As String)
            _singleInputSheetName = value
        End Set
    End Property
End Class
