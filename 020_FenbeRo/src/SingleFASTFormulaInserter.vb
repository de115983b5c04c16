' Inserts one parsed formula into a workbook. SsAdder lays out the formula's rows from column 0 of
' the destination row. FormulaPopulator then fills the cells, the variable and each of its local
' clones are copied across the sheet, and the workbook set is recalculated. ParseEqnNode turns an
' equation node into a variable, resolving its precedents against ExistingVars.
Imports SpreadsheetGear

Public Class SingleFASTFormulaInserter
    Inherits SingleFormulaInserter

    Private _FASTHandler As FASTItems
    Private _SignSwitchHandler As SignSwitchAdder
    Private _SsAdder As SpreadsheetStructureAdder
    Private _Timelines As Dictionary(Of TimeAxis, TimePeriod)
    Private _Groups As MMGroups
    ''' <summary>
    ''' InsertFormula needs SsAdder, Options and ExistingVars; SsAdder is assigned only by the other
    ''' constructor.
    ''' </summary>
    Public Sub New()

    End Sub

    Friend Sub New(ByVal ops As ModelMakerOptions, ByVal FormatHelper As Formatter, ByVal DestinationBook As WorkbookExtended,
            ByVal FASTHandler As FASTItems, ByVal TitleHandler As TitleAdder, ByVal SignSwitchHandler As SignSwitchAdder,
            ByVal NoOfPeriods As Dictionary(Of TimeAxis, Integer), ByVal ExistingVars As SourceModelVariables,
            ByVal ModelPeriodVariable As ISourceModelVariable, ByVal Translator As IModelParser, ssAdder As SpreadsheetStructureAdder)
        Me.Options = ops
        Me.FormatHelper = FormatHelper
        Me.DestinationBook = DestinationBook
        Me.FASTHandler = FASTHandler
        Me.TitleHandler = TitleHandler
        Me.SignSwitchHandler = SignSwitchHandler
        _SsAdder = ssAdder
        Me.NoOfPeriods = NoOfPeriods
        Me.ExistingVars = ExistingVars
        Me.ModelPeriodVariable = ModelPeriodVariable
        Me.Parser = Translator
    End Sub
    Friend Property FASTHandler As FASTItems
        Get
            Return _FASTHandler
        End Get
        Set(value As FASTItems)
            _FASTHandler = value
        End Set
    End Property
    Friend Property SignSwitchHandler As SignSwitchAdder
        Get
            Return _SignSwitchHandler
        End Get
        Set(value As SignSwitchAdder)
            _SignSwitchHandler = value
        End Set
    End Property
    Public ReadOnly Property SsAdder As SpreadsheetStructureAdder
        Get
            Return _SsAdder
        End Get
    End Property
    Public ReadOnly Property Timelines As Dictionary(Of TimeAxis, TimePeriod)
        Get
            Return _Timelines
        End Get
    End Property

    Public ReadOnly Property Groups As MMGroups
        Get
            Return _Groups
        End Get
    End Property

    Public Overrides Function InsertFormula(ByVal newFormula As ISourceModelVariable, ByVal destRange As IRange,
        ByVal useNamedRangesIfExist As Boolean, ByVal sheetRepeatElements As List(Of MMElements)) As IRange
        ' SpreadsheetGear columns are zero-based, so offsetting by -Column moves to column 0 of
        ' the same row. For example, a destRange in column 5 is offset by -5. The placer's column
        ' offsets are measured from this cell.
        Dim targetStart As IRange = destRange.Offset(0, -destRange.Column)
        ' Placement always uses the primary time axis, with row anchoring and spacer rows taken
        ' from Options.
        Dim result As IRange = SsAdder.PlaceFormula(False, targetStart, newFormula, Options.FASTRowAnchorAllLinks, Options.SpacerRowAfterIngredients, TimeAxis.Primary, sheetRepeatElements)
        ' Populating runs after placement, once the variable's cell positions have been recorded.
        FormulaPopulator.privPopulateOneFormula(newFormula, Me.ExistingVars, useNamedRangesIfExist)

        SsAdder.CopyAcrossSheet(newFormula)

        If newFormula.UsedFunctionsLocal IsNot Nothing Then
            ' Local clones created during placement, such as balance flows, need copying too,
            ' since their rows are separate from the main formula's.
            For Each ufl In newFormula.UsedFunctionsLocal.Values
                SsAdder.CopyAcrossSheet(ufl)
            Next
        End If

        ' Recalculates every workbook in the set so the inserted cells hold computed values before
        ' returning.
        destRange.WorkbookSet.Calculate()

        Return result
    End Function

    Public Overrides Function ParseEqnNode(ByVal newFormula As IEquationNode) As ISourceModelVariable
        ' Precedents are set against ExistingVars before Translate runs.
        Dim result As ISourceModelVariable = Parser?.CreateOrModifyVariableFromEquationNode(newFormula, False)
        Parser.SetPrecedents(result, Me.ExistingVars)
        result.Translate()
        Return result
    End Function

End Class
