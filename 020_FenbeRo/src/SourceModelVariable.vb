' Provides the abstract base for a model variable whose formula a SourceTranslator parses and
' whose values sit in rows on SpreadsheetGear worksheets. Most formula facts are read from or
' written through the shared _sourceFunctionTranslator, so it must be set before those members
' run: used functions, Excel function text, dimensions, and the input, data and terminal flags.
' Translate pushes dimensions into the translator and pulls back dimensions, the corkscrew flag
' and terminal state. Cell positions are kept in location sets for standard, closing, movement,
' sign-switch and per-report rows. Each axis-aware call handles Main or the stored axis itself and
' forwards any other axis to the companion in _varsOnDifferentAxes. Positions are stored through
' the SetWhereInExcel overloads before the update, row, grouping, named-range and deletion members
' read them, and several cached answers are cleared only by the setters or Translate that own
' them.
Imports ModelMaker.DocumentLibrary
Imports Newtonsoft.Json
Imports SpreadsheetGear

''' <summary>
''' Implements both the model-variable interface and ISmartNode; the ISmartNode members (Name_,
''' Group_, Formula, Children, IsConstant, IsTerminalValue) present the variable as a node whose
''' children are its used functions.
''' </summary>
Public MustInherit Class SourceModelVariable
    Implements ISourceModelVariable
    Implements ISmartNode

    ''' <summary>
    ''' Set only by Translate from the translator, so it reads False until Translate has run; while
    ''' False, InFlows, OutFlows, NumberOfFlows and UsedFunctionsOpening throw and
    ''' InitialBalanceFlagName reads empty.
    ''' </summary>
    Private _isCorkscrew As Boolean
    ''' <summary>
    ''' Shown as the ISmartNode formula of a dimensioned input, because such an input holds a
    ''' separate value for each element combination and no single value can stand for it.
    ''' </summary>
    Private Const _variousValues As String = "<Various values>"
    Protected _name As String
    Protected _unit As IUnit
    Protected _group As MMGroup
    Private _dimensions As MMDimensions
    ''' <summary>
    ''' Cache of every element combination of _dimensions, filled lazily by ElementCombinations and
    ''' reset to Nothing by the Dimensions setter and by Translate;
    ''' TotalCombinationsAcrossAllDimensions reads it directly.
    ''' </summary>
    Private _myElementCombinations As List(Of MMElements) = Nothing
    Protected _isConstant As Boolean
    Protected _constantIsCalculated As Boolean
    Protected _isSumOfAbove As Boolean
    ''' <summary>
    ''' Holds the parsed formula; most formula, precedent and data queries forward to it, so on a
    ''' variable made by the short name-and-standard-name constructor, which never sets it, those
    ''' members raise a null reference.
    ''' </summary>
    Protected _sourceFunctionTranslator As SourceTranslator
    ''' <summary>
    ''' Inflow and outflow lists of a corkscrew; they may stay Nothing, which IsCorkscrewWithNoFlows
    ''' treats as empty, whereas NumberOfFlows needs both lists set.
    ''' </summary>
    Private _inFlows As List(Of ISourceModelVariable)
    Private _outFlows As List(Of ISourceModelVariable)
    Private _initialBalanceFlagName As String
    Private _insertedInExcel As Boolean
    Private _insertedClosingInExcel As Boolean
    Private _insertedOpeningInExcel As Boolean
    Private _nameInsertedOnSheet As Boolean
    ''' <summary>
    ''' Fixed at construction; a local clone takes its first precedent as _originalVariable, always
    ''' reports its stored _mainAxis and never gets a visible name.
    ''' </summary>
    Private _isLocalClone As Boolean
    Private _yCoord As Integer
    Private _originalVariable As ISourceModelVariable
    Private _switchSignForReport As Boolean
    Private _isInitialBalance As Boolean
    Private _initialBalanceVar As ISourceModelVariable
    ''' <summary>
    ''' Cache for IsBalanceButNotCorkscrew: it holds False once a check has failed, or whatever the
    ''' setter stored; Nothing means the check is run again on the next read.
    ''' </summary>
    Private _aggregateBalance As Boolean? = Nothing
    ''' <summary>
    ''' Cache for ShouldHaveVisibleName, decided on the first read from the options and flags;
    ''' Nothing means no decision has been made yet.
    ''' </summary>
    Private _hasVis As Boolean? = Nothing
    ''' <summary>
    ''' Replaced wholesale by Translate with the translator's list, rather than added to.
    ''' </summary>
    Protected _nonConstantTerminalChildren As New List(Of String)
    Private _putCalculationOnReport As Boolean

    Public Property IsRowTotal As Boolean Implements ISourceModelVariable.IsRowTotal

    Public MustOverride ReadOnly Property RowTotalDependentName As String Implements ISourceModelVariable.RowTotalDependentName

    Public MustOverride ReadOnly Property HasRowTotalDependent As Boolean Implements ISourceModelVariable.HasRowTotalDependent

    Public MustOverride ReadOnly Property HasScenarioSelectorDependent As Boolean Implements ISourceModelVariable.HasScenarioSelectorDependent

    Public MustOverride ReadOnly Property ScenarioSelectorDependentName As String Implements ISourceModelVariable.ScenarioSelectorDependentName

    Public Property ReportCalculatedOn As IReport Implements ISourceModelVariable.ReportCalculatedOn

    ''' <summary>
    ''' Looks up the named range in the standard location set with the False flag, whereas
    ''' GetAssociatedRange passes True; both go through Locations, which is _whereInExcel.
    ''' </summary>
    Public Function NamedRangeOfFirstCell(elems As MMElements) As IName Implements ISourceModelVariable.NamedRangeOfFirstCell
        Return Locations.NamedRange(elems, False)
    End Function

    ''' <summary>
    ''' Only the standard location set is re-pointed at the new workbook; the closing, movement,
    ''' sign-switch and report location sets are not passed the new book here.
    ''' </summary>
    Public Sub UpdateLocations(newBook As IWorkbook) Implements ISourceModelVariable.UpdateLocations
        Locations.UpdateLocations(newBook)
    End Sub

    Public ReadOnly Property IsCorkscrew As Boolean Implements ISourceModelVariable.IsCorkscrew
        Get
            Return _isCorkscrew
        End Get
    End Property

    Public ReadOnly Property Units As IUnit Implements ISourceModelVariable.Units
        Get
            Return _unit
        End Get
    End Property

    ''' <summary>
    ''' These three dimension views come straight from the translator, so they reflect the most
    ''' recent translation rather than the Dimensions property.
    ''' </summary>
    Public ReadOnly Property CollapsedDimensions As MMDimensions Implements ISourceModelVariable.CollapsedDimensions
        Get
            Return _sourceFunctionTranslator.CollapsedDimensions
        End Get
    End Property

    Public ReadOnly Property ExpandedDimensions As MMDimensions Implements ISourceModelVariable.ExpandedDimensions
        Get
            Return _sourceFunctionTranslator.ExpandedDimensions
        End Get
    End Property

    Public ReadOnly Property AllDimensionsCollapsed As Boolean Implements ISourceModelVariable.AllDimensionsCollapsed
        Get
            Return _sourceFunctionTranslator.AllDimensionsCollapsed
        End Get
    End Property

    ''' <summary>
    ''' True whenever every dimension is collapsed, even if CollapsedDimensions itself is Nothing or
    ''' empty; otherwise True only for a non-empty collapsed set.
    ''' </summary>
    Public ReadOnly Property HasCollapsedDimensions As Boolean Implements ISourceModelVariable.HasCollapsedDimensions
        Get
            If AllDimensionsCollapsed Then
                Return True
            Else
                Return CollapsedDimensions IsNot Nothing AndAlso CollapsedDimensions.Any
            End If
        End Get
    End Property

    Public ReadOnly Property HasExpandedDimensions As Boolean Implements ISourceModelVariable.HasExpandedDimensions
        Get
            Return (ExpandedDimensions IsNot Nothing) AndAlso ExpandedDimensions.Any
        End Get
    End Property

    ''' <summary>
    ''' Wraps the single function in a one-item list and appends it to the existing local functions
    ''' through SetUsedFunctionsLocal, keyed with Nothing elements; that method skips a key that is
    ''' already present.
    ''' </summary>
    Protected Sub AddToUsedFunctionsLocal(functionToAdd As ISourceModelVariable, Optional IgnoreDuplicates As Boolean = False) Implements ISourceModelVariable.AddToUsedFunctionsLocal
        SetUsedFunctionsLocal(New List(Of ISourceModelVariable)({functionToAdd}), True)
    End Sub

    Public Property PivotTableLink As String Implements ISourceModelVariable.PivotTableLink

    Public Property StandardNumberFormatToApply As NamedNumberFormat Implements ISourceModelVariable.StandardNumberFormatToApply

    Public ReadOnly Property IsRatio As Boolean Implements ISourceModelVariable.IsRatio
        Get
            If _unit Is Nothing Then Return False
            Return _unit.IsRatio
        End Get
    End Property
    Public Overridable ReadOnly Property AutoSetsPrecedents As Boolean Implements ISourceModelVariable.AutoSetsPrecedents
        'Relevant for OptimisationRangeVariable and OptimisationConstraintVariable and SalesForecastVariable
        Get
            Return False
        End Get
    End Property
    ''' <summary>
    ''' A variable counts as a check either through its unit or through any ancestor group; for
    ''' example a variable whose group's parent is the checks group is a check even though its unit
    ''' is not.
    ''' </summary>
    Public ReadOnly Property IsCheck As Boolean Implements ISourceModelVariable.IsCheck
        Get
            Return unitsAreCheck() OrElse inChecksGroup(_group)
        End Get
    End Property
    Private Function unitsAreCheck() As Boolean
        If _unit Is Nothing Then
            Return False
        Else
            Return _unit.IsCheck
        End If
    End Function
    ''' <summary>
    ''' Walks Parent links upward until a checks group is met or the top of the chain (Nothing) is
    ''' passed.
    ''' </summary>
    Private Function inChecksGroup(pGroup As MMGroup) As Boolean
        If pGroup Is Nothing Then
            Return False
        ElseIf pGroup.IsChecksGroup Then
            Return True
        Else
            Return inChecksGroup(pGroup.Parent)
        End If
    End Function
    ''' <summary>
    ''' Same unit-or-ancestor rule as IsCheck, applied to alerts groups instead of checks groups.
    ''' </summary>
    Public ReadOnly Property IsAlert As Boolean Implements ISourceModelVariable.IsAlert
        Get
            Return unitsAreAlert() OrElse inAlertsGroup(_group)
        End Get
    End Property
    Private Function unitsAreAlert() As Boolean
        If _unit Is Nothing Then
            Return False
        Else
            Return _unit.IsAlert
        End If
    End Function
    Private Function inAlertsGroup(pGroup As MMGroup) As Boolean
        If pGroup Is Nothing Then
            Return False
        ElseIf pGroup.IsAlertsGroup Then
            Return True
        Else
            Return inAlertsGroup(pGroup.Parent)
        End If
    End Function
    ''' <summary>
    ''' Compares the lower-cased unit text, so "Counter" and "COUNTER" both count; with no unit
    ''' UnitsSource is empty and the answer is False.
    ''' </summary>
    Public ReadOnly Property IsCounter As Boolean Implements ISourceModelVariable.IsCounter
        Get
            Return UnitsSource.ToLower = "counter"
        End Get
    End Property
    Public Property CreatePrimaryEquivalent As Boolean Implements ISourceModelVariable.CreatePrimaryEquivalent

    Public MustOverride Function Copy(newFormula As String) As ISourceModelVariable Implements ISourceModelVariable.Copy

    Public Property Comment As String Implements ISourceModelVariable.Comment
        Get
            Return _comment
        End Get
        Set(value As String)
            _comment = value
        End Set
    End Property

    Public MustOverride Property [PrimaryEquivalent] As ISourceModelVariable Implements ISourceModelVariable.PrimaryEquivalent
    Public MustOverride Property [SecondaryEquivalent] As ISourceModelVariable Implements ISourceModelVariable.SecondaryEquivalent

    Public MustOverride Property ValueFinalPeriod As Object Implements ISourceModelVariable.ValueFinalPeriod

    Public MustOverride ReadOnly Property IsOpeningBalancePointer As Boolean Implements ISourceModelVariable.IsOpeningBalancePointer

    Public MustOverride Sub SetConstantInput(value As Boolean) Implements ISourceModelVariable.SetConstantInput

    Public MustOverride ReadOnly Property OpeningBalancePointer As ISourceModelVariable Implements ISourceModelVariable.OpeningBalancePointer

    Public MustOverride ReadOnly Property IsDelayFunction As Boolean Implements ISourceModelVariable.IsDelayFunction

    Public MustOverride ReadOnly Property HasPivotTableLink As Boolean Implements ISourceModelVariable.HasPivotTableLink

    Public MustOverride ReadOnly Property IsPercent As Boolean Implements ISourceModelVariable.IsPercent

    Public MustOverride Property SourceFormula As String Implements ISourceModelVariable.SourceFormula

    Public MustOverride Function ConstantValue(ElementList As MMElements) As String Implements ISourceModelVariable.ConstantValue

    Public MustOverride Function ConstantValue(Axis As TimeAxis, ElementList As MMElements) As String Implements ISourceModelVariable.ConstantValue

    Public MustOverride Function LocalClone(PointToClosingBalance As Boolean) As ISourceModelVariable Implements ISourceModelVariable.LocalClone

    Public MustOverride Function LocalClone(PointToClosingBalance As Boolean, Dimensions As MMDimensions) As ISourceModelVariable Implements ISourceModelVariable.LocalClone

    Public MustOverride ReadOnly Property IsInputExpression As Boolean Implements ISourceModelVariable.IsInputExpression

    Public MustOverride ReadOnly Property IsLocalCloneOfSumAbove As Boolean Implements ISourceModelVariable.IsLocalCloneOfSumAbove
    Public MustOverride ReadOnly Property HasPivotDataFunction As Boolean

    Public MustOverride Function MakeReportVariableFromMe(report As IReport) As ISourceModelVariable Implements ISourceModelVariable.MakeReportVariableFromMe

    Public MustOverride ReadOnly Property ProjectDimensions As MMDimensions Implements ISourceModelVariable.ProjectDimensions

    ''' <summary>
    ''' _comment starts as an empty string, so this is False until a non-empty comment is set;
    ''' assigning Nothing also reads False because VB compares Nothing as equal to "".
    ''' </summary>
    Public ReadOnly Property HasComment As Boolean Implements ISourceModelVariable.HasComment
        Get
            Return _comment <> ""
        End Get
    End Property

    ''' <summary>
    ''' The checks run in this order, so the months-per-period standard name wins before the
    ''' constant test. Apart from that case, a per-axis calculation is needed only for a
    ''' non-constant, non-placeholder variable whose top group is a time group. Even then it is not
    ''' needed when its own group is the compression-variables group.
    ''' </summary>
    Public ReadOnly Property SeparateCalcsForEachAxis As Boolean Implements ISourceModelVariable.SeparateCalcsForEachAxis
        Get
            If StandardName = StandardNameEnum.MonthsPerPeriod Then
                Return True ' even for constants, this is set automatically to vary by calendar
            ElseIf _isConstant Then
                Return False
            ElseIf IsPlaceholder Then
                Return False
            ElseIf _group Is Nothing OrElse _group.UltimateParent Is Nothing Then
                Return False
            ElseIf _group.UltimateParent.IsTimeGroup Then
                Return Not _group.IsCompressionVariablesGroup
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Removes only a trailing "!!BEG" marker: "Debt!!BEG" becomes "Debt", while "Debt!!BEG2" is
    ''' returned unchanged.
    ''' </summary>
    Public ReadOnly Property TrimmedName As String Implements ISourceModelVariable.TrimmedName
        Get
            If _name.EndsWith("!!BEG") Then
                Return Left(_name, Len(_name) - Len("!!BEG"))
            Else
                Return _name
            End If
        End Get
    End Property
    Public ReadOnly Property OnPrimaryTimeAxis As Boolean Implements ISourceModelVariable.OnPrimaryTimeAxis
        Get
            Return MainAxis = TimeAxis.Primary
        End Get
    End Property
    ''' <summary>
    ''' A stored axis other than Main, or any stored axis on a local clone, is returned as it is; a
    ''' stored Main defers to the group's TimeAxis, which needs _group to be set.
    ''' </summary>
    Public Overridable Property MainAxis As TimeAxis Implements ISourceModelVariable.MainAxis
        Get
            If _isLocalClone OrElse _mainAxis <> TimeAxis.Main Then
                Return _mainAxis
            Else
                Return _group.TimeAxis
            End If
        End Get
        Set(value As TimeAxis)
            _mainAxis = value
        End Set
    End Property
    Public Property IsSumOfAbove As Boolean Implements ISourceModelVariable.IsSumOfAbove
        Get
            Return _isSumOfAbove
        End Get
        Friend Set(value As Boolean)
            _isSumOfAbove = value
        End Set
    End Property
    ''' <summary>
    ''' Companion variables keyed by axis; location calls for an axis that is neither Main nor
    ''' _mainAxis are forwarded here, and the dictionary indexer used by most of them throws
    ''' KeyNotFoundException when no companion exists for that axis.
    ''' </summary>
    Protected _varsOnDifferentAxes As New Dictionary(Of TimeAxis, ISourceModelVariable)
    ''' <summary>
    ''' The raw stored axis; the axis-routing checks below compare against this field, not against
    ''' the MainAxis property.
    ''' </summary>
    Protected _mainAxis As TimeAxis

    Protected _comment As String = ""
    Protected _translationIssues As List(Of String)
    ''' <summary>
    ''' A placeholder never switches sign whatever was stored; the stored value shows again once the
    ''' variable stops being a placeholder.
    ''' </summary>
    Public Property SwitchSignForReport As Boolean Implements ISourceModelVariable.SwitchSignForReport
        Get
            If IsPlaceholder Then
                Return False
            Else
                Return _switchSignForReport
            End If
        End Get
        Set(value As Boolean)
            _switchSignForReport = value
        End Set
    End Property
    ''' <summary>
    ''' Only a corkscrew exposes its opening used functions; any other variable throws
    ''' InvalidOperationException, so callers test IsCorkscrew first.
    ''' </summary>
    Friend ReadOnly Property UsedFunctionsOpening As SourceModelVariables Implements ISourceModelVariable.UsedFunctionsOpening
        Get
            If IsCorkscrew Then
                Return _usedFunctionsOpening
            Else
                Throw New InvalidOperationException
            End If
        End Get
    End Property
    ''' <summary>
    ''' The setter stores unconditionally but the getter filters, so a non-corkscrew reads an empty
    ''' name even after a value was assigned.
    ''' </summary>
    Public Property InitialBalanceFlagName As String Implements ISourceModelVariable.InitialBalanceFlagName
        Get
            If IsCorkscrew Then
                Return _initialBalanceFlagName
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            _initialBalanceFlagName = value
        End Set
    End Property
    Public Property InitialBalanceVariable As ISourceModelVariable Implements ISourceModelVariable.InitialBalanceVariable
        Get
            Return _initialBalanceVar
        End Get
        Set(value As ISourceModelVariable)
            _initialBalanceVar = value
        End Set
    End Property

    Public Property IsInitialBalance As Boolean Implements ISourceModelVariable.IsInitialBalance
        Get
            Return _isInitialBalance
        End Get
        Set(value As Boolean)
            _isInitialBalance = value
        End Set
    End Property


    ''' <summary>
    ''' Counts inflows plus outflows, e.g. 2 inflows and 1 outflow give 3; it throws for a
    ''' non-corkscrew and needs both lists to be set.
    ''' </summary>
    Friend ReadOnly Property NumberOfFlows As Integer Implements ISourceModelVariable.NumberOfFlows
        Get
            If IsCorkscrew Then
                Return InFlows.Count + OutFlows.Count
            Else
                Throw New InvalidOperationException
            End If
        End Get
    End Property

    ''' <summary>
    ''' Inputs go on an input sheet and everything else on a calculation sheet, so a sum-of-above or
    ''' period-number variable, which IsInput reports as not an input, goes to a calculation sheet.
    ''' </summary>
    Friend ReadOnly Property Type As MMSheetType Implements ISourceModelVariable.Type
        Get
            If IsInput Then
                Return MMSheetType.InputSheet
            Else
                Return MMSheetType.CalculationSheet
            End If
        End Get
    End Property

    Friend Property UseNamedRangeInsteadOfCellRef As Boolean Implements ISourceModelVariable.UseNamedRangeInsteadOfCellRef

    ''' <summary>
    ''' Asks about the variable's effective main axis as given by the MainAxis property.
    ''' </summary>
    Friend Function HasAssociatedNamedRange(elems As MMElements, Optional visibleOnly As Boolean = False) As Boolean _
    Implements ISourceModelVariable.HasAssociatedNamedRange
        Return HasAssociatedNamedRange(elems, MainAxis, visibleOnly)
    End Function

    ''' <summary>
    ''' On Main or the stored axis the standard location set answers; any other axis is answered by
    ''' that axis's companion. A missing named range gives False, and with visibleOnly an existing
    ''' range must also be visible.
    ''' </summary>
    Friend Function HasAssociatedNamedRange(elems As MMElements, axis As TimeAxis, visibleOnly As Boolean) As Boolean _
    Implements ISourceModelVariable.HasAssociatedNamedRange

        Dim nmdRange As IName

        If axis = _mainAxis OrElse axis = TimeAxis.Main Then
            nmdRange = Locations.NamedRange(elems, True)
        Else
            nmdRange = _varsOnDifferentAxes(axis).GetAssociatedNamedRange(elems, axis)
        End If
        If nmdRange Is Nothing Then
            Return False
        ElseIf visibleOnly Then
            Return nmdRange.Visible
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Asks for the named range stored with no element combination, i.e. the one for the variable
    ''' as a whole, with the same Nothing and visibility rules as above.
    ''' </summary>
    Public Function HasAssociatedNamedRange(Optional visibleOnly As Boolean = False) As Boolean Implements ISourceModelVariable.HasAssociatedNamedRange
        Dim nmdRange As IName

        nmdRange = Locations.NamedRange(Nothing, False)
        If nmdRange Is Nothing Then
            Return False
        ElseIf visibleOnly Then
            Return nmdRange.Visible
        Else
            Return True
        End If
    End Function

    Friend Function EntireFastBlock() As IRange Implements ISourceModelVariable.EntireFASTBlock
        Return EntireFastBlock(MainAxis)
    End Function

    ''' <summary>
    ''' Other axes use the companion only when calculations are separate per axis; otherwise the
    ''' main-axis rows serve every axis.
    ''' </summary>
    Friend Function EntireFastBlock(axis As TimeAxis) As IRange Implements ISourceModelVariable.EntireFASTBlock
        If axis = _mainAxis OrElse axis = TimeAxis.Main Then
            Return getEntireFastBlockMainAxis(axis)
        ElseIf SeparateCalcsForEachAxis Then
            Return _varsOnDifferentAxes(axis).EntireFASTBlock(axis)
        Else
            Return getEntireFastBlockMainAxis(axis)
        End If
    End Function
    Private Function getEntireFastBlockMainAxis _
        (axis As TimeAxis) As IRange
        'Returns all the worksheet rows, because the balance has other lines, in addition to this variable 
        '    (eg. inflows, outflows, funding)
        Dim firstRow, ff, thisRow As Integer

        ' Balances have no block computed here and throw NotImplementedException.
        If IsBalance Then
            Throw New NotImplementedException
        Else
            ' firstRow actually holds the bottom row; ff starts there and is pulled up to the
            ' earliest row found. Example: bottom row 20 and local functions starting at rows 12
            ' and 15 give ff 12, so rows 11 to 20 are returned.
            firstRow = BottomRow()
            ff = firstRow
            ' Without local functions the block starts one row above the variable's own first row;
            ' with them, only their first rows and the bottom row are compared.
            If UsedFunctionsLocal Is Nothing Then
                ff = FirstRowInExcel(axis)
            Else
                For Each vbl In UsedFunctionsLocal.Values
                    thisRow = vbl.FirstRowInExcel(axis)
                    If thisRow < ff Then ff = thisRow
                Next
            End If

            ' Reads the cached sheet field directly, so a location must already have been stored
            ' or SheetOfFirstItem() called; EntireRow widens the one-column range to whole rows.
            Return _sheetOfFirstItem.Cells(ff - 1, 0, firstRow, 0).EntireRow
        End If
    End Function
    Private Function BottomRow() As Integer
        'Returns the bottom row, out of the last row
        Dim thisRow, br As Integer

        br = 0
        ' For a dimensioned variable every combination's standard cell is checked and the largest
        ' row kept, e.g. rows 5, 6 and 7 give 7; an undimensioned variable uses its single
        ' location.
        If HasDimensions Then
            For Each combs In ElementCombinations(Nothing)
                thisRow = GetWhereInExcel(combs, True).Row
                If thisRow > br Then br = thisRow
            Next
        Else
            br = GetWhereInExcel(Nothing, True).Row
        End If
        Return br
    End Function

    ''' <summary>
    ''' Closing named ranges live only in the closing location set, which SetWhereInExcel fills for
    ''' corkscrews.
    ''' </summary>
    Friend Function GetAssociatedRangeClosing(elemComb As MMElements) As IName _
    Implements ISourceModelVariable.GetAssociatedNamedRangeClosing
        Return _whereClosingInExcel.NamedRange(elemComb, True)
    End Function

    Friend Function GetAssociatedRangeClosing(elemComb As MMElements, axis As TimeAxis) As IName _
    Implements ISourceModelVariable.GetAssociatedNamedRangeClosing
        If axis = _mainAxis OrElse axis = TimeAxis.Main Then
            Return _whereClosingInExcel.NamedRange(elemComb, True)
        Else
            Return _varsOnDifferentAxes(axis).GetAssociatedNamedRangeClosing(elemComb, axis)
        End If
    End Function
    Friend Function GetAssociatedRange(Optional elemComb As MMElements = Nothing) As IName _
    Implements ISourceModelVariable.GetAssociatedNamedRange
        Return Locations.NamedRange(elemComb, True)
    End Function
    Friend Function GetAssociatedRange(elemComb As MMElements, axis As TimeAxis) As IName _
    Implements ISourceModelVariable.GetAssociatedNamedRange
        If axis = _mainAxis OrElse axis = TimeAxis.Main Then
            Return Locations.NamedRange(elemComb, True)
        Else
            Return _varsOnDifferentAxes(axis).GetAssociatedNamedRange(elemComb, axis)
        End If
    End Function
    ''' <summary>
    ''' Decides whether a variable that is not a corkscrew still behaves as a balance because
    ''' everything it depends on is a balance. A sum-of-above line checks the lines it adds up and
    ''' any other variable checks its non-local precedents. A local clone, a variable without
    ''' precedents, or a sum-of-above line with no resolved lines is never one.
    ''' </summary>
    Public Overridable Property IsBalanceButNotCorkscrew As Boolean Implements ISourceModelVariable.IsBalanceButNotCorkscrew
        Get
            If IsCorkscrew Then Return False
            ' Re-entry during the same check answers True, so a chain of variables that loops back
            ' to this one does not by itself make the result False.
            If _inAggBalanceCheckLoop Then Return True

            ' Only False results, and values given to the setter, are cached; a True result is
            ' worked out again on every read.
            If _aggregateBalance.HasValue Then Return _aggregateBalance.Value
            _inAggBalanceCheckLoop = True
            Try
                Dim balances As List(Of ISourceModelVariable)

                If IsSumOfAbove Then
                    balances = UsedFunctionsForSumOfAbove
                    If balances Is Nothing Then
                        _aggregateBalance = False
                        Return False
                    End If
                Else
                    If _isLocalClone Then
                        _aggregateBalance = False
                        Return False
                    End If
                    If HasPrecedentsOtherThanTime Then
                        balances = UsedFunctionsNotLocal.Values.ToList
                    Else
                        _aggregateBalance = False
                        Return False
                    End If
                End If
                ' Each entry must be this variable itself (same Name), a balance, or such an
                ' aggregate balance; e.g. a total of two balances is True, but a single
                ' non-balance flow among them makes it False.
                For Each var In balances
                    Try
                        If Not (var.Name = Name OrElse var.IsBalance OrElse var.IsBalanceButNotCorkscrew) Then
                            _aggregateBalance = False
                            Return False
                        End If
                    Catch ex As StackOverflowException
                        Throw New CalmetoReportException("The model appears to be circular")
                    End Try
                Next
            Finally
                _inAggBalanceCheckLoop = False
            End Try
            Return True
        End Get
        Set(value As Boolean)
            _aggregateBalance = value
        End Set
    End Property

    Friend ReadOnly Property IsDate As Boolean Implements ISourceModelVariable.IsDate
        Get
            If _unit Is Nothing Then
                Return False
            Else
                Return _unit.IsDate
            End If
        End Get
    End Property

    Public Property YCoordinate As Integer Implements ISourceModelVariable.YCoordinate
        Get
            Return _yCoord
        End Get
        Set(value As Integer)
            _yCoord = value
        End Set
    End Property

    ''' <summary>
    ''' _inAggBalanceCheckLoop is the re-entry guard used by IsBalanceButNotCorkscrew.
    ''' </summary>
    Private _inAggBalanceCheckLoop, _IsSubTotalNotSumOfAbove As Boolean
    Public Property SubTotalNotSumOfAbove As Boolean Implements ISourceModelVariable.SubTotalNotSumOfAbove
        Get
            Return _IsSubTotalNotSumOfAbove
        End Get
        Set(value As Boolean)
            _IsSubTotalNotSumOfAbove = value
        End Set
    End Property

    ''' <summary>
    ''' Makes a bare named variable carrying a standard name; it leaves the unit, group, translator
    ''' and dimensions unset, so members that read the translator cannot be used on it.
    ''' </summary>
    Public Sub New(name As String, stdName As StandardNameEnum)
        Initialise()
        _name = name
        StandardName = stdName
    End Sub
    ''' <summary>
    ''' Builds a full variable from its parsed parts; group must not be Nothing because its TimeAxis
    ''' seeds _mainAxis, and for a local clone precedents must hold at least one entry, the first of
    ''' which becomes the original variable.
    ''' </summary>
    Public Sub New(name As String, units As IUnit, precedents As SourceModelVariables,
            group As MMGroup,
            isResult As Boolean,
            IsConstant As Boolean, ' Boolean flag which is true if the variable is hard-wired to a constant (eg. loan duration)
            isSumOfAbove As Boolean,
            subTotalNotSumOfAbove As Boolean,
            dimensions As MMDimensions,
            FunctionTranslator As SourceTranslator,
            localClone As Boolean,
            hasDependents As Boolean, Optional standardName As StandardNameEnum = StandardNameEnum.None
            )
        Initialise()
        _name = name
        _unit = units
        _sourceFunctionTranslator = FunctionTranslator
        ' The precedents are handed to the translator, which from then on holds the used-functions
        ' collection that IsConstant, Children and HasPrecedentsOtherThanTime read.
        _sourceFunctionTranslator.UsedFunctions = precedents
        _group = group
        _isSumOfAbove = isSumOfAbove
        SubTotalNotSumOfAbove = subTotalNotSumOfAbove
        _dimensions = dimensions
        _whereInExcel = New SpreadsheetLocations(Me)
        _whereMovementsInExcel = New Dictionary(Of String, ISpreadsheetLocations)
        _whereClosingInExcel = New SpreadsheetLocations(Me)
        _isConstant = IsConstant
        _isLocalClone = localClone
        If _isLocalClone Then
            _originalVariable = precedents.Values.First
        End If
        _mainAxis = group.TimeAxis
        _HasDependents = hasDependents
    End Sub
    ''' <summary>
    ''' Throws for anything that is not a local clone, so callers check IsLocalClone first, as
    ''' isInputConstantThatDoesNotVaryByAxis and ApplicableElems do.
    ''' </summary>
    Friend ReadOnly Property OriginalVariableOfLocalClone As ISourceModelVariable _
        Implements ISourceModelVariable.OriginalVariableOfLocalClone
        Get
            If _isLocalClone Then Return _originalVariable Else _
            Throw New InvalidOperationException()
        End Get
    End Property
    Protected _isBalance As Boolean
    'Boolean flag indicating whether this function is a balance
    Public ReadOnly Property IsBalance As Boolean Implements ISourceModelVariable.IsBalance
        Get
            Return _isBalance
        End Get
    End Property
    Public ReadOnly Property IsData As Boolean Implements ISourceModelVariable.IsData
        Get
            Return _sourceFunctionTranslator.IsData
        End Get
    End Property
    ''' <summary>
    ''' A period-number or sum-of-above variable is never an input, whatever the translator reports.
    ''' </summary>
    Public Overridable ReadOnly Property IsInput As Boolean Implements ISourceModelVariable.IsInput
        Get
            If isPeriodNumber OrElse _isSumOfAbove Then
                Return False
            Else
                Return _sourceFunctionTranslator.IsInput
            End If
        End Get
    End Property

    Public ReadOnly Property DimensionCount As Integer Implements ISourceModelVariable.DimensionCount
        Get
            If _dimensions Is Nothing Then Return 0
            Return _dimensions.Count
        End Get
    End Property
    Protected ReadOnly Property isPeriodNumber As Boolean

        Get
            Return StandardName = StandardNameEnum.PeriodNumber
        End Get
    End Property
    ''' <summary>
    ''' Needs a unit; given one, a formula that ends in a percent also counts as dimensionless even
    ''' if the unit does not.
    ''' </summary>
    Friend ReadOnly Property IsDimensionLess As Boolean Implements ISourceModelVariable.IsDimensionless
        Get
            If _unit Is Nothing Then
                Return False
            Else
                Return _unit.IsDimensionless OrElse _sourceFunctionTranslator.EndsWithPercent
            End If
        End Get
    End Property
    Friend ReadOnly Property HasCurrencyUnits As Boolean Implements ISourceModelVariable.HasCurrencyUnits
        Get
            If _unit Is Nothing Then
                Return False
            Else
                Return _unit.IsCurrency
            End If
        End Get
    End Property

    Public Overridable ReadOnly Property HasDimensions As Boolean Implements ISourceModelVariable.HasDimensions
        Get
            Return (_dimensions IsNot Nothing) AndAlso _dimensions.Count <> 0
        End Get
    End Property
    ''' <summary>
    ''' The group can be given only once: Nothing throws ArgumentNullException and a second
    ''' assignment throws InvalidOperationException. The full constructor already sets _group, so
    ''' this setter succeeds only on a variable built by the short constructor.
    ''' </summary>
    Public Property [Group] As MMGroup Implements [ISourceModelVariable].Group
        Get
            Return _group
        End Get
        Set(value As MMGroup)
            If value Is Nothing Then
                Throw New ArgumentNullException
            ElseIf _group Is Nothing Then
                _group = value
            Else
                Throw New InvalidOperationException
            End If
        End Set
    End Property
    Public Property [Name] As String Implements [ISourceModelVariable].Name
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
        End Set
    End Property
    ''' <summary>
    ''' Data items and constants are never time bases; they are ruled out before the translator is
    ''' asked.
    ''' </summary>
    Public Overridable ReadOnly Property IsTimeBase As Boolean Implements ISourceModelVariable.IsTimeBase
        Get
            If _sourceFunctionTranslator.IsData OrElse _isConstant Then Return False
            Return _sourceFunctionTranslator.IsTimeBase
        End Get
    End Property
    Public Overridable ReadOnly Property SourceModelInternal As Boolean Implements ISourceModelVariable.SourceModelInternal
        Get
            Return [IsOptimisationVariable] OrElse Me.IsSumOfAbove OrElse _sourceFunctionTranslator.IsInternal
        End Get
    End Property

    Private _DoNotCheck As Boolean
    Public Property DoNotCheck As Boolean Implements ISourceModelVariable.DoNotCheck
        Get
            Return _DoNotCheck
        End Get
        Set(value As Boolean)
            _DoNotCheck = value
        End Set
    End Property

    Public ReadOnly Property HasEmbeddedConstant As Boolean Implements ISourceModelVariable.HasEmbeddedConstant
        Get
            Return _sourceFunctionTranslator.HasEmbeddedConstant
        End Get
    End Property

    Public ReadOnly Property IsLocalClone As Boolean Implements ISourceModelVariable.IsLocalClone
        Get
            Return _isLocalClone
        End Get
    End Property

    ''' <summary>
    ''' This is the ISmartNode notion of constant: no used functions at all. It is independent of
    ''' the _isConstant flag passed to the constructor, and a sum-of-above line is never constant
    ''' here even though it has no used functions. A subclass may work it out more fully.
    ''' </summary>
    Public Overridable ReadOnly Property IsConstant As Boolean Implements ISmartNode.IsConstant, ISourceModelVariable.IsConstant
        Get
            If _isSumOfAbove Then
                Return False
            Else
                Return _sourceFunctionTranslator.UsedFunctions Is Nothing OrElse Not _sourceFunctionTranslator.UsedFunctions.Any
            End If
        End Get
    End Property
    Private ReadOnly Property Name_ As String Implements ISmartNode.Name
        Get
            Return _name
        End Get
    End Property
    ''' <summary>
    ''' Gives a readable formula for the node view. For a calculated variable the translator's
    ''' pieces are joined in order, e.g. "=A1*" and "B1" give "=A1*B1", and no pieces give an empty
    ''' string.
    ''' </summary>
    Public ReadOnly Property Formula As String Implements ISmartNode.Formula
        Get
            If IsInput Then
                If HasDimensions Then
                    Return _variousValues
                Else
                    ' An undimensioned input shows its constant value on the primary axis, looked
                    ' up with no element combination.
                    Return ConstantValue(TimeAxis.Primary, Nothing)
                End If
            ElseIf IsSumOfAbove Then
                Return "<sum of items above it on report>"
            Else
                Dim frmla As String = ""
                Dim xlF As String() = _sourceFunctionTranslator.XlFunction

                If xlF Is Nothing Then
                    Return ""
                Else
                    Dim i As Integer
                    For i = 0 To xlF.GetUpperBound(0)
                        frmla = frmla & xlF(i)
                    Next i
                    Return frmla
                End If
            End If
        End Get
    End Property
    Private ReadOnly Property Group_ As String Implements ISmartNode.Group
        Get
            Return _group.Name
        End Get
    End Property
    ''' <summary>
    ''' Builds a new list on each read, holding the used functions in collection order; a variable
    ''' with no used functions has no children.
    ''' </summary>
    ReadOnly Property Children As List(Of ISmartNode) Implements ISmartNode.Children
        Get
            Dim myChildren As New List(Of ISmartNode)
            If _sourceFunctionTranslator.UsedFunctions IsNot Nothing Then
                For Each vbl As ISmartNode In _sourceFunctionTranslator.UsedFunctions.Values
                    myChildren.Add(vbl)
                Next
            End If
            Return myChildren
        End Get
    End Property

    ''' <summary>
    ''' Unlike InFlows and OutFlows this never throws: a non-corkscrew gives False, and a Nothing
    ''' list counts as empty.
    ''' </summary>
    Friend ReadOnly Property IsCorkscrewWithNoFlows As Boolean Implements ISourceModelVariable.IsCorkscrewWithNoFlows
        Get
            If IsCorkscrew Then
                Dim hasInFlows As Boolean = _inFlows IsNot Nothing AndAlso _inFlows.Count > 0
                Dim hasOutFlows As Boolean = _outFlows IsNot Nothing AndAlso _outFlows.Count > 0
                Return Not (hasInFlows Or hasOutFlows)
            Else
                Return False
            End If
        End Get
    End Property
    ''' <summary>
    ''' Decides whether one main-axis location can stand for every axis. A local clone judges by its
    ''' original variable; otherwise an input constant without per-axis calculations qualifies, and
    ''' failing that the terminal-value flag decides.
    ''' </summary>
    Protected Function isInputConstantThatDoesNotVaryByAxis() As Boolean
        If IsLocalClone Then
            If OriginalVariableOfLocalClone.IsInput AndAlso OriginalVariableOfLocalClone.IsConstant AndAlso
            Not OriginalVariableOfLocalClone.SeparateCalcsForEachAxis Then Return True
            Return OriginalVariableOfLocalClone.IsTerminalValue
        ElseIf IsInput AndAlso IsConstant AndAlso Not SeparateCalcsForEachAxis Then
            Return True
        Else
            Return IsTerminalValue
        End If
    End Function
    ''' <summary>
    ''' Defaults to the Main axis, which resolves to this variable's own locations after the
    ''' primary-axis shortcut in the full overload.
    ''' </summary>
    Public Overridable Function GetWhereInExcel(subscriptElements As MMElements, Optional matchExactly As Boolean = True) As IRange Implements ISourceModelVariable.GetWhereInExcel
        Return GetWhereInExcel(subscriptElements, matchExactly, TimeAxis.Main)
    End Function
    ''' <summary>
    ''' Report positions are kept apart from model positions; a report with nothing stored yields
    ''' Nothing rather than an error.
    ''' </summary>
    Public Function GetWhereInExcel(report As IReport, subscriptElements As MMElements, exactMatch As Boolean) As IRange Implements ISourceModelVariable.GetWhereInExcel
        If reportLocations.ContainsKey(report) Then
            Return reportLocations(report).Item(subscriptElements, exactMatch)
        Else
            Return Nothing
        End If
    End Function
    Public Overridable Function GetWhereInExcel(subscriptElements As MMElements, matchExactly As Boolean, axis As TimeAxis) As IRange Implements ISourceModelVariable.GetWhereInExcel
        Dim r As IRange

        ' An input constant that does not vary by axis is first looked up on the primary-axis
        ' companion when one exists; only if that lookup gives Nothing does the normal routing
        ' below run.
        If _varsOnDifferentAxes IsNot Nothing AndAlso _varsOnDifferentAxes.ContainsKey(TimeAxis.Primary) _
        AndAlso isInputConstantThatDoesNotVaryByAxis() Then
            r = _varsOnDifferentAxes(TimeAxis.Primary).GetWhereInExcel(subscriptElements, matchExactly)
            If r IsNot Nothing Then Return r
        End If

        ' Main, the stored axis, or a constant without per-axis calculations use the standard
        ' locations; any other axis goes to its companion, and a missing companion gives Nothing
        ' here instead of throwing.
        If axis = TimeAxis.Main OrElse axis = _mainAxis OrElse (IsConstant AndAlso Not SeparateCalcsForEachAxis) Then
            Return _whereInExcel.Item(subscriptElements, matchExactly)
        Else
            If _varsOnDifferentAxes.ContainsKey(axis) Then
                Return _varsOnDifferentAxes(axis).GetWhereInExcel(subscriptElements, matchExactly)
            Else
                Return Nothing
            End If
        End If
    End Function
    Friend Function GetWhereClosingInExcel(subscriptElements As MMElements, Optional matchExactly As Boolean = True) As IRange Implements ISourceModelVariable.GetWhereClosingInExcel
        Return GetWhereClosingInExcel(subscriptElements, matchExactly, TimeAxis.Main)
    End Function
    Friend Function GetWhereClosingInExcel(subscriptElements As MMElements, matchExactly As Boolean, axis As TimeAxis) As IRange Implements ISourceModelVariable.GetWhereClosingInExcel
        If axis = _mainAxis OrElse axis = TimeAxis.Main Then
            ' For a balance that is an input or not a corkscrew, the closing value sits in the
            ' standard row; only a calculated corkscrew has separate closing rows. An aggregate
            ' balance also uses its standard row, and any other variable has no closing position
            ' and throws.
            If IsBalance Then
                If IsInput OrElse Not IsCorkscrew Then
                    Return _whereInExcel.Item(subscriptElements, matchExactly)
                Else
                    Return _whereClosingInExcel.Item(subscriptElements, matchExactly)
                End If
            ElseIf IsBalanceButNotCorkscrew Then
                Return _whereInExcel.Item(subscriptElements, matchExactly)
            Else
                Throw New InvalidOperationException
            End If
        Else
            ' Other axes use the companion's two-argument overload, which the companion resolves
            ' on its own Main axis.
            Return _varsOnDifferentAxes(axis).GetWhereClosingInExcel(subscriptElements, matchExactly)
        End If
    End Function
    ''' <summary>
    ''' Filled lazily from the first location found with no elements and inexact matching, then
    ''' kept; it stays Nothing while no location has been stored.
    ''' </summary>
    Friend Function SheetOfFirstItem() As IWorksheet Implements ISourceModelVariable.SheetOfFirstItem

        If _sheetOfFirstItem Is Nothing Then
            Dim irng As IRange
            irng = GetWhereInExcel(Nothing, False)
            If irng IsNot Nothing Then _sheetOfFirstItem = irng.Worksheet
        End If
        Return _sheetOfFirstItem
    End Function
    ''' <summary>
    ''' For the main axis this returns the field as it stands, without the lazy lookup done by the
    ''' parameterless overload.
    ''' </summary>
    Friend Function SheetOfFirstItem(Axis As TimeAxis) As IWorksheet Implements ISourceModelVariable.SheetOfFirstItem
        If Axis = _mainAxis OrElse Axis = TimeAxis.Main Then
            Return _sheetOfFirstItem
        Else
            Return _varsOnDifferentAxes(Axis).SheetOfFirstItem
        End If
    End Function
    Friend Sub UpdateWhereInExcel(excelRange As IRange, movementRanges As Dictionary(Of String, IRange), closingRange As IRange, subscriptElements As MMElements) Implements ISourceModelVariable.UpdateWhereInExcel
        UpdateWhereInExcel(excelRange, movementRanges, closingRange, subscriptElements, TimeAxis.Main)
    End Sub

    Friend Sub UpdateWhereInExcel _
    (excelRange As IRange, movementRanges As Dictionary(Of String, IRange), closingRange As IRange, subscriptElements As MMElements, axis As TimeAxis) _
    Implements ISourceModelVariable.UpdateWhereInExcel
        ' Only the top-left cell of each range is recorded, for the standard, closing and every
        ' movement location.
        If axis = TimeAxis.Main OrElse _mainAxis = axis Then

            _whereInExcel.UpdateLocation(excelRange.Cells(0, 0), subscriptElements)
            ' The standard location is updated before this test, so a non-balance has already
            ' moved when ArgumentException is raised; every movement key must already exist in
            ' _whereMovementsInExcel or the indexer throws KeyNotFoundException.
            If IsBalance Then
                _whereClosingInExcel.UpdateLocation(closingRange.Cells(0, 0), subscriptElements)
                For Each kvp In movementRanges
                    _whereMovementsInExcel(kvp.Key).UpdateLocation(kvp.Value.Cells(0, 0), subscriptElements)
                Next
            Else
                Throw New ArgumentException
            End If
        Else
            _varsOnDifferentAxes(axis).UpdateWhereInExcel(excelRange, movementRanges, closingRange, subscriptElements)
        End If

    End Sub
    Friend Sub UpdateWhereInExcel(excelRange As IRange, subscriptElements As MMElements) Implements ISourceModelVariable.UpdateWhereInExcel
        UpdateWhereInExcel(excelRange, subscriptElements, TimeAxis.Main)
    End Sub
    Friend Sub UpdateWhereInExcel(excelRange As IRange, subscriptElements As MMElements, axis As TimeAxis) _
    Implements ISourceModelVariable.UpdateWhereInExcel
        ' Update the location of where the VARIABLE IS POSITIONED IN EXCEL

        If axis = TimeAxis.Main OrElse axis = _mainAxis Then
            _whereInExcel.UpdateLocation(excelRange.Cells(0, 0), subscriptElements)
        Else
            _varsOnDifferentAxes(axis).UpdateWhereInExcel(excelRange, subscriptElements)
        End If
    End Sub

    Friend Sub SetWhereInExcel(excelRange As IRange, movementRanges As Dictionary(Of String, IRange), closingRange As IRange, subscriptElements As MMElements) Implements ISourceModelVariable.InitialisePositionInExcel
        SetWhereInExcel(excelRange, movementRanges, closingRange, subscriptElements, TimeAxis.Main)
    End Sub
    ''' <summary>
    ''' Passes Nothing for movements, so a corkscrew placed through this overload keeps its existing
    ''' movement location sets.
    ''' </summary>
    Friend Sub SetWhereInExcel(openingRange As IRange, closingRange As IRange, elements As MMElements, axis As TimeAxis) Implements ISourceModelVariable.InitialisePositionInExcel
        SetWhereInExcel(openingRange, Nothing, closingRange, elements, axis)
    End Sub

    Public Property ShouldHaveVisibleName As Boolean Implements ISourceModelVariable.ShouldHaveVisibleName
        Get
            ' Decided once and cached: a local clone never gets a visible name, and the cell-ref
            ' override or the all-names global option always gives one. Otherwise any of the
            ' report-line, input or standard-name options that matches the variable turns it on.
            If Not _hasVis.HasValue Then
                If IsLocalClone Then
                    _hasVis = False
                ElseIf UseNamedRangeInsteadOfCellRef Then
                    _hasVis = True
                ElseIf ModelMakerOptions.AddNamedRangeAll Then
                    _hasVis = True
                Else
                    _hasVis = False
                    If ModelMakerOptions.AddNamedRangeReportLines AndAlso IsReportLine Then _hasVis = True
                    If ModelMakerOptions.AddNamedRangeInputs AndAlso IsInput Then _hasVis = True
                    If ModelMakerOptions.AddNamedRangeStandardTime AndAlso IsStandardName Then _hasVis = True
                End If
            End If
            Return _hasVis.GetValueOrDefault
        End Get
        Set(value As Boolean)
            ' A value set here replaces the cached decision, including before the first read.
            _hasVis = value
        End Set
    End Property
    Public Property IsReportLine As Boolean Implements ISourceModelVariable.IsReportLine

    ''' <summary>
    ''' Each report gets its own location set on first use. A combination already stored is moved
    ''' only when update is True; otherwise the duplicate raises InvalidOperationException naming
    ''' the variable and report. New entries are stored without a visible name on the Main axis.
    ''' </summary>
    Friend Sub SetWhereInExcel(location As IRange, report As IReport, subscriptElements As MMElements, update As Boolean) Implements ISourceModelVariable.InitialisePositionInExcel
        If Not reportLocations.ContainsKey(report) Then reportLocations.Add(report, New SpreadsheetLocations(Me))
        With reportLocations(report)
            If .ContainsLocation(subscriptElements, True) Then
                If update Then
                    .UpdateLocation(location, subscriptElements)
                Else
                    Throw New InvalidOperationException("The location for " & Name & " on report " & report.Title & " has already been stored")
                End If
            Else
                .StoreNewLocation(location, Name, subscriptElements, False, LocationType.StandardOrClosing, TimeAxis.Main)
            End If
        End With
    End Sub
    ''' <summary>
    ''' Keyed by report object, and written only by the report overload of SetWhereInExcel.
    ''' </summary>
    Private reportLocations As New Dictionary(Of IReport, ISpreadsheetLocations)
    ''' <summary>
    ''' Acts on the standard location set only; closing, movement and sign-switch ranges keep their
    ''' own visibility.
    ''' </summary>
    Public Sub MakeNamedRangeVisible(elems As MMElements) Implements ISourceModelVariable.MakeNamedRangeVisible
        _whereInExcel.NamedRange(elems, True).Visible = True
    End Sub

    ''' <summary>
    ''' Stores a corkscrew's first position: the opening row in the standard set and the closing row
    ''' in the closing set, both under the visible-name rule. Movement rows never get a visible
    ''' name, and a non-Nothing movementRanges replaces the whole movement dictionary with fresh
    ''' sets. A non-corkscrew throws after its standard location has been stored.
    ''' </summary>
    Friend Sub SetWhereInExcel(excelRange As IRange, movementRanges As Dictionary(Of String, IRange), closingRange As IRange, subscriptElements As MMElements, axis As TimeAxis) Implements ISourceModelVariable.InitialisePositionInExcel
        If axis = TimeAxis.Main OrElse axis = _mainAxis Then

            _whereInExcel.StoreNewLocation(excelRange.Cells(0, 0), Name, subscriptElements,
                                      ShouldHaveVisibleName, LocationType.Opening, axis)
            If IsCorkscrew Then
                _whereClosingInExcel.StoreNewLocation(closingRange.Cells(0, 0), Name, subscriptElements,
                                      ShouldHaveVisibleName, LocationType.StandardOrClosing, axis)
                If movementRanges IsNot Nothing Then
                    _whereMovementsInExcel = New Dictionary(Of String, ISpreadsheetLocations)
                    For Each kvp In movementRanges
                        _whereMovementsInExcel.Add(kvp.Key, New SpreadsheetLocations(Me))
                        _whereMovementsInExcel(kvp.Key).StoreNewLocation(kvp.Value.Cells(0, 0), Name, subscriptElements, False, LocationType.Movement,
                                                axis)
                    Next
                End If
            Else
                Throw New InvalidOperationException
            End If
            ' The first stored range fixes the sheet used by SheetOfFirstItem and by the
            ' block-range member.
            If _sheetOfFirstItem Is Nothing Then _sheetOfFirstItem = excelRange.Worksheet
        Else
            _varsOnDifferentAxes(axis).InitialisePositionInExcel(excelRange, movementRanges, closingRange, subscriptElements)
        End If
    End Sub
    Protected Friend Sub SetWhereInExcel(excelRange As IRange, subscriptElements As MMElements) Implements ISourceModelVariable.InitialisePositionInExcel
        SetWhereInExcel(excelRange, subscriptElements, TimeAxis.Main)
    End Sub
    ''' <summary>
    ''' Stays on this variable's own locations for Main, Unknown, the stored axis, a local clone, or
    ''' a variable whose one location serves every axis; only the remaining cases go to the axis
    ''' companion.
    ''' </summary>
    Protected Friend Sub SetWhereInExcel(excelRange As IRange, subscriptElements As MMElements, axis As TimeAxis) Implements ISourceModelVariable.InitialisePositionInExcel
        'and opening (if separate)
        ' We do not know to be sure what type this function is.
        If axis = TimeAxis.Main OrElse axis = TimeAxis.Unknown OrElse _mainAxis = axis OrElse IsLocalClone OrElse isInputConstantThatDoesNotVaryByAxis() Then
            ' Any failure while storing breaks into an attached debugger and is then rethrown
            ' unchanged.
            Try
                _whereInExcel.StoreNewLocation(excelRange.Cells(0, 0), Name, subscriptElements,
                                      ShouldHaveVisibleName, LocationType.StandardOrClosing, axis)
            Catch ex As Exception
                Debugger.Break()
                Throw
            End Try
            If _sheetOfFirstItem Is Nothing Then
                _sheetOfFirstItem = excelRange.Worksheet
            End If
        Else
            _varsOnDifferentAxes(axis).InitialisePositionInExcel(excelRange, subscriptElements)
        End If
    End Sub

    ''' <summary>
    ''' A local clone reports the cells of its first used function rather than its own, on the given
    ''' axis with exact matching; other variables use their own full GetWhereInExcel routing.
    ''' </summary>
    Public Function OriginalExcelRange(subscriptElements As MMElements, axis As TimeAxis) As IRange Implements ISourceModelVariable.OriginalExcelRange
        If _isLocalClone Then
            Return CType(_sourceFunctionTranslator.UsedFunctions.First.Value, SourceModelVariable).GetWhereInExcel(subscriptElements, True, axis)
        Else
            Return GetWhereInExcel(subscriptElements, True, axis)
        End If
    End Function
    Public Overridable Function FirstRowInExcel() As Integer Implements ISourceModelVariable.FirstRowInExcel
        Return FirstRowInExcel(MainAxis)
    End Function
    ''' <summary>
    ''' Other axes go to the companion only when calculations are separate per axis; otherwise every
    ''' axis shares the main rows.
    ''' </summary>
    Public Overridable Function FirstRowInExcel(axis As TimeAxis) As Integer Implements ISourceModelVariable.FirstRowInExcel
        If axis = TimeAxis.Main OrElse axis = _mainAxis Then
            Return _whereInExcel.FirstRow
        ElseIf SeparateCalcsForEachAxis Then
            Return _varsOnDifferentAxes(axis).FirstRowInExcel(axis)
        Else
            Return _whereInExcel.FirstRow
        End If
    End Function
    Public Overridable Function LastRowInExcel() As Integer Implements ISourceModelVariable.LastRowInExcel
        Return LastRowInExcel(MainAxis)
    End Function

    Public Overridable Function LastRowInExcel(axis As TimeAxis) As Integer Implements ISourceModelVariable.LastRowInExcel
        If axis = TimeAxis.Main OrElse axis = _mainAxis Then
            Return getLastRowMainAxis()
        ElseIf SeparateCalcsForEachAxis Then
            Return _varsOnDifferentAxes(axis).LastRowInExcel
        Else
            Return getLastRowMainAxis()
        End If
    End Function
    Private Function getLastRowMainAxis() As Integer
        If IsBalance Then
            ' The pattern for the balance line is to put the initial balance in the opening column,
            '      and for subsequent time periods to put closing balance inc the row in which the initial balance was put
            ' The closing balance is, by definition, the last row with data, Hence
            '     if the balance appears entirely in the opening column, _whereClosingInExcel.LastRow()
            '           will be the same as FirstRowInExcel
            '     if the balance appears entirely in the closing date column, _whereClosingInExcel.LastRow()
            '           will be one greater than FirstRowInExcel
            'Hence for a corkscrew we can use _wherClosingInExcel provided that there is at least one time period
            Dim LastRow As Integer

            ' The result is the largest last row across the closing, standard, every movement and
            ' any sign-switch location set; e.g. standard 40, closing 41 and movements 38 and 42
            ' give 42.
            LastRow = Math.Max(_whereClosingInExcel.LastRow, _whereInExcel.LastRow)
            For Each whereMove As SpreadsheetLocations In _whereMovementsInExcel.Values
                LastRow = Math.Max(LastRow, whereMove.LastRow)
            Next
            If _whereSwitchSignInExcel IsNot Nothing Then LastRow = Math.Max(LastRow, _whereSwitchSignInExcel.LastRow)
            Return LastRow
        Else
            Return _whereInExcel.LastRow
        End If

    End Function
    ''' <summary>
    ''' Created empty here and returned by UsedFunctionsOpening, which only corkscrews may read.
    ''' </summary>
    Private _usedFunctionsOpening As New SourceModelVariables
    ''' <summary>
    ''' With addToExisting the translator's current local collection is extended, or a new one made
    ''' if it has none; without it a new collection replaces the old one. Each variable is keyed by
    ''' VariableNameAndType with the given elements, and a key already present is skipped. Each
    ''' added variable records this one as its UsedBy, so adding A and B to a collection holding A
    ''' adds only B.
    ''' </summary>
    Public Sub SetUsedFunctionsLocal(listOfFunctions As List(Of ISourceModelVariable), addToExisting As Boolean, Optional elements As MMElements = Nothing) _
    Implements ISourceModelVariable.SetUsedFunctionsLocal
        Dim localFns As SourceModelVariables

        If addToExisting Then
            localFns = _sourceFunctionTranslator.UsedFunctionsLocal
        End If
        If localFns Is Nothing Then localFns = New SourceModelVariables
        For Each vbl In listOfFunctions
            Dim key = New VariableNameAndType(vbl, elements)
            If Not localFns.ContainsKey(key) Then
                localFns.Add(key, vbl)
                vbl.UsedBy = Me
            End If
        Next
        _sourceFunctionTranslator.UsedFunctionsLocal = localFns
    End Sub

    Public Overridable ReadOnly Property SourceElements As String() Implements ISourceModelVariable.SourceElements
        Get
            Return _sourceFunctionTranslator.Elements
        End Get
    End Property
    Public Overridable ReadOnly Property XLFunction As String() Implements ISourceModelVariable.XLFunction
        Get
            Return _sourceFunctionTranslator.XlFunction
        End Get
    End Property

    Public ReadOnly Property XLFunctionOpening As String() Implements ISourceModelVariable.XLFunctionOpening
        Get
            Return _sourceFunctionTranslator.XlFunctionOpening
        End Get
    End Property

    ''' <summary>
    ''' An empty dimension set is stored as Nothing, so HasDimensions and DimensionCount treat empty
    ''' and missing alike; every assignment drops the cached combinations.
    ''' </summary>
    Public Property Dimensions As MMDimensions Implements ISourceModelVariable.Dimensions
        Get
            Return _dimensions
        End Get
        Set(values As MMDimensions)
            If values Is Nothing Then
                _dimensions = Nothing
            ElseIf values.Count = 0 Then
                _dimensions = Nothing
            Else
                _dimensions = values
            End If
            _myElementCombinations = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Default state shared by both constructors: empty name, no unit, empty standard, closing and
    ''' movement location sets, and CreatePrimaryEquivalent switched on.
    ''' </summary>
    Private Sub Initialise()
        _name = ""
        _unit = Nothing
        _whereInExcel = New SpreadsheetLocations(Me)
        _whereMovementsInExcel = New Dictionary(Of String, ISpreadsheetLocations)
        _whereClosingInExcel = New SpreadsheetLocations(Me)
        CreatePrimaryEquivalent = True
    End Sub

    ''' <summary>
    ''' No dimensions count as one combination and leave the cache untouched; otherwise the cache is
    ''' filled as a side effect and its size returned.
    ''' </summary>
    Private Function CalculateTotalCombinationsAcrossAllDimensions(dims As MMDimensions) As Integer
        If dims Is Nothing Then Return 1
        _myElementCombinations = dims.AllCombinations
        Return _myElementCombinations.Count
    End Function
    Public Function ExpandDimensions _
    (variable As ISourceModelVariable, dimensionsToExpand As MMDimensions, fixedElements As MMElements) As String _
    Implements ISourceModelVariable.ExpandDimensions
        ' For use in SUMIF statements to combine elements
        Dim expandedExpression As String = ""
        Dim allCombinations As List(Of MMElements) = dimensionsToExpand.AllCombinations
        Dim newElms As MMElements
        ' Each combination is prefixed by the fixed elements, looked up on the given variable with
        ' inexact matching and written as a relative A1 address with the external flag set.
        ' Entries are joined by commas and a closing parenthesis is appended, so the caller writes
        ' the opening part; two combinations give "addr1,addr2)".
        For Each elms In allCombinations
            newElms = New MMElements
            For Each elem In fixedElements
                newElms.Add(elem)
            Next
            For Each elem In elms
                newElms.Add(elem)
            Next
            If expandedExpression <> "" Then expandedExpression = expandedExpression & ","
            expandedExpression = expandedExpression & variable.GetWhereInExcel(newElms, False).GetAddress(False, False,
                ReferenceStyle.A1, True)
        Next
        expandedExpression = expandedExpression & ")"

        Return expandedExpression
    End Function
    Public Overridable Function ElementCombinations(Optional containsAll As MMElements = Nothing) As List(Of MMElements) _
    Implements ISourceModelVariable.ElementCombinations
        ' Returns the list of element combinations to apply to any subscripted variable equal to this function
        ' containsAll is intended to indicate a subset of elements, such that the returned values must contain
        '   those elements
        Dim elmComb As List(Of MMElements)

        ' A variable without dimensions gets a new empty list, never Nothing.
        If Dimensions Is Nothing OrElse (Not Dimensions.Any) Then
            Return New List(Of MMElements)
        End If

        ' The cache is filled on first use. The Dimensions setter and Translate clear it, so it
        ' is rebuilt after the dimensions change.
        If _myElementCombinations Is Nothing Then CalculateTotalCombinationsAcrossAllDimensions(Dimensions)
        ' Without a filter the cached list itself is returned, so a caller that changes it changes
        ' the cache. With a filter, a new list keeps only the combinations holding every filter
        ' element, e.g. filter {A} keeps {A,X} and {A,Y} but not {B,X}.
        If containsAll Is Nothing OrElse Not containsAll.Any Then
            elmComb = _myElementCombinations
        Else
            elmComb = (From x In _myElementCombinations Where x.ContainsAll(containsAll)).ToList
        End If
        Return elmComb

    End Function
    ''' <summary>
    ''' This reads 1 until ElementCombinations has filled the cache, and again after Dimensions is
    ''' reset or Translate runs, even for a dimensioned variable.
    ''' </summary>
    Public ReadOnly Property TotalCombinationsAcrossAllDimensions As Integer _
    Implements ISourceModelVariable.TotalCombinationsAcrossAllDimensions
        Get
            If _myElementCombinations Is Nothing Then Return 1
            Return _myElementCombinations.Count
        End Get
    End Property

    Public Overridable Property NamesOfUsedFunctionsForSumOfAbove As List(Of String) Implements ISourceModelVariable.NamesOfUsedFunctionsForSumOfAbove
    Public Overridable Property UsedFunctionsForSumOfAbove As List(Of ISourceModelVariable) Implements ISourceModelVariable.UsedFunctionsForSumOfAbove
    ''' <summary>
    ''' Resolves the stored names against the given tree in name order, replacing any earlier list;
    ''' when no names are stored nothing changes and any earlier list is kept.
    ''' </summary>
    Public Sub SetSumOfAboveFunctions(fnTree As SourceModelVariables) Implements ISourceModelVariable.SetSumOfAboveFunctions
        If NamesOfUsedFunctionsForSumOfAbove Is Nothing Then Exit Sub
        UsedFunctionsForSumOfAbove = New List(Of ISourceModelVariable)
        For Each nme As String In NamesOfUsedFunctionsForSumOfAbove
            UsedFunctionsForSumOfAbove.Add(fnTree.ItemByName(nme, False))
        Next
    End Sub

    Public Overridable Property UsedFunctions() As SourceModelVariables Implements ISourceModelVariable.UsedFunctions
        Get
            Return _sourceFunctionTranslator.UsedFunctions
        End Get
        Set(value As SourceModelVariables)
            _sourceFunctionTranslator.UsedFunctions = value
        End Set
    End Property

    Public ReadOnly Property HasLocalClones As Boolean Implements ISourceModelVariable.HasLocalClones
        Get
            Return _sourceFunctionTranslator.HasLocalClones
        End Get
    End Property

    Public Overridable Property UsedFunctionsLocal As SourceModelVariables Implements ISourceModelVariable.UsedFunctionsLocal
        Get
            Return _sourceFunctionTranslator.UsedFunctionsLocal
        End Get
        Set(value As SourceModelVariables)
            _sourceFunctionTranslator.UsedFunctionsLocal = value
        End Set
    End Property
    Public Overridable Property UsedFunctionsNotLocal As SourceModelVariables Implements ISourceModelVariable.UsedFunctionsNotLocal
        Get
            Return _sourceFunctionTranslator.UsedFunctionsNotLocal
        End Get
        Set(value As SourceModelVariables)
            _sourceFunctionTranslator.UsedFunctionsNotLocal = value
        End Set
    End Property
    ''' <summary>
    ''' True for any non-empty used-functions collection; Nothing and empty both give False.
    ''' </summary>
    Public ReadOnly Property HasPrecedentsOtherThanTime As Boolean Implements ISourceModelVariable.HasPrecedentsOtherThanTime
        Get
            If _sourceFunctionTranslator.UsedFunctions Is Nothing Then Return False
            If _sourceFunctionTranslator.UsedFunctions.Count = 0 Then Return False
            Return True
        End Get
    End Property

    Private _numberFormatOverride As String
    Public Property NumberFormatOverride As String Implements ISourceModelVariable.NumberFormatOverride
        Get
            Return _numberFormatOverride
        End Get
        Set(value As String)
            _numberFormatOverride = value
        End Set
    End Property
    Public ReadOnly Property UnitsExcel As String Implements ISourceModelVariable.UnitsExcel
        Get
            If _unit Is Nothing Then Return ""
            Return _unit.ExternalRepresentation
        End Get
    End Property

    ''' <summary>
    ''' Cached worksheet, set by the first SetWhereInExcel call that stores a location or by
    ''' SheetOfFirstItem().
    ''' </summary>
    Private _sheetOfFirstItem As IWorksheet
    Public ReadOnly Property UnitsSource As String Implements ISourceModelVariable.UnitsSource
        Get
            If _unit Is Nothing Then Return ""
            Return _unit.ExternalRepresentation
        End Get
    End Property

    ''' <summary>
    ''' _whereInExcel holds the standard or opening rows, _whereClosingInExcel the closing rows of
    ''' corkscrews, _whereSwitchSignInExcel report sign-switch rows and is created on demand, and
    ''' _whereMovementsInExcel one location set per movement name.
    ''' </summary>
    Private _whereInExcel As ISpreadsheetLocations
    Private _whereClosingInExcel As ISpreadsheetLocations
    Private _whereSwitchSignInExcel As ISpreadsheetLocations
    Private _whereMovementsInExcel As Dictionary(Of String, ISpreadsheetLocations)

    Public Property NameInsertedOnSheet As Boolean Implements ISourceModelVariable.NameInsertedOnSheet
        Get
            Return _nameInsertedOnSheet
        End Get
        Set(value As Boolean)
            _nameInsertedOnSheet = value
        End Set
    End Property

    Public ReadOnly Property TranslationIssues As List(Of String) Implements ISourceModelVariable.TranslationIssues
        Get
            Return _translationIssues
        End Get
    End Property
    Public Function Translate(PointToClosingBalance As Boolean, FlagToApply As String) As Boolean Implements ISourceModelVariable.Translate
        'Converts the source function into excel syntax (or at least an equivalent version)
        'The following properties are set as a result of running this method:
        '   _translationIssues
        '   _dimensions
        '   _nonConstantTerminalChildren
        '   _isCorkscrew
        '   IsTerminalValue
        Dim pObjectLink As SourceTranslator

        pObjectLink = _sourceFunctionTranslator
        ' The current dimensions are pushed into the translator first and read back afterwards
        ' because translation may change them; the combination cache is then cleared so it is
        ' rebuilt from the new dimensions.
        pObjectLink.Dimensions = _dimensions
        Translate = pObjectLink.Translate(PointToClosingBalance, FlagToApply)

        ' Success clears the issues to Nothing; failure keeps the translator's source issues for
        ' TranslationIssues.
        If Translate = True Then
            _translationIssues = Nothing
        Else
            _translationIssues = pObjectLink.SourceIssues
        End If

        _dimensions = pObjectLink.Dimensions
        _myElementCombinations = Nothing

        _nonConstantTerminalChildren = pObjectLink.NonConstantTerminalChildren
        ' List of names of parent functions of any variableType's level functions which contains a non-numeric terminal
        '   (eg. if Revenue depends on Rate, I-O Min and I-O Max, and Rate depends on Y, then Rate is included 
        '       in the list regardless of its terminal value.)
        '   if there are any terminal values the parent of the terminal value must be expanded

        _isCorkscrew = pObjectLink.IsCorkscrew
        ' A calculated constant marks the variable terminal; otherwise the flag is left as the
        ' translator already holds it and is never reset to False here.
        If pObjectLink.IsCalculatedConstant Then
            IsTerminalValue = True
        End If
        pObjectLink = Nothing
    End Function
    ''' <summary>
    ''' Runs with closing-balance pointing off and an empty flag.
    ''' </summary>
    Public Overridable Function Translate() As Boolean Implements ISourceModelVariable.Translate
        Return Translate(False, "")
    End Function

    Public Function ApplicableElems(elems As MMElements) As MMElements Implements ISourceModelVariable.ApplicableElems
        'Returns the MMElements which are in the dimensions relevant to this VARIABLE - this is done for
        '   MODEL variables which correspond to a SOURCE AREA variable with dimensions
        Dim targetElems As MMElements
        Dim srcDims As MMDimensions

        ' A local clone keeps only the elements whose parent dimension belongs to its original
        ' variable; e.g. elements A of dimension D1 and B of D2, against an original dimensioned
        ' by D1 alone, give {A}. No elements, no original dimensions or no match give Nothing, and
        ' other variables get the elements back unchanged.
        If IsLocalClone Then
            srcDims = OriginalVariableOfLocalClone.Dimensions
            If elems Is Nothing OrElse srcDims Is Nothing OrElse (Not srcDims.Any) Then
                Return Nothing
            Else
                targetElems = New MMElements
                For Each elem In elems
                    If srcDims.Contains(elem.Parent) Then targetElems.Add(elem)
                Next
                If targetElems.Any Then
                    Return targetElems
                Else
                    Return Nothing
                End If
            End If
        Else
            Return elems
        End If

    End Function
    ''' <summary>
    ''' Groups the primary-axis rows, then also the stored axis when it is not primary, so the
    ''' primary grouping is not applied twice.
    ''' </summary>
    Public Sub GroupOutline() Implements ISourceModelVariable.GroupOutline
        groupOutlineOneAxis(TimeAxis.Primary)
        If _mainAxis <> TimeAxis.Primary Then
            groupOutlineOneAxis(_mainAxis)
        End If
    End Sub

    Protected Friend Sub groupOutlineOneAxis() Implements ISourceModelVariable.GroupOutlineOneAxis
        groupOutlineOneAxis(MainAxis)
    End Sub
    Protected Friend Sub groupOutlineOneAxis(axis As TimeAxis)
        ' Provides outlining to reflect the dimensions of the variable so that it is easy to collapse the variable showing only its
        '   total value (and it's dimension title), & it can also contract a given dimension
        Dim firstRow, lastRow As Long
        Dim whSht As IWorksheet

        If axis = TimeAxis.Main OrElse axis = _mainAxis Then
            whSht = _whereInExcel.Worksheet
            ' Without a worksheet the problem is reported through telemetry and nothing is
            ' grouped.
            If whSht Is Nothing Then
                Telemetry.SubmitIssue("Could not find the worksheet for " & Name & " when trying to group it", Nothing)
                Exit Sub
            End If
            firstRow = _whereInExcel.FirstRow

            lastRow = _whereInExcel.LastRow
            ' Only dimensioned variables are grouped, with A1 row numbers offset from the stored
            ' rows. Example: stored rows 10 to 15 group A12:A16 for an ordinary variable and
            ' A14:A18 for a balance.
            If _dimensions IsNot Nothing Then
                If IsBalance Then
                    whSht.Range(
                       "A" & CStr(firstRow + 4) & ":A" & CStr(lastRow + 3)).EntireRow.Group()
                Else
                    whSht.Range("A" & CStr(firstRow + 2) & ":A" & CStr(lastRow + 1)).EntireRow.Group()
                End If
            End If
        Else
            _varsOnDifferentAxes(axis).groupOutlineOneAxis()
        End If
    End Sub

    Public Sub InsertDataIntoExcel() Implements ISourceModelVariable.InsertDataIntoExcel
        'Adds the values from the dataXLTable into the _whereInExcel range
        If (Not _sourceFunctionTranslator.IsData) Then _
            Throw New InvalidOperationException(Name & " is not a data item. Can't insert data for it.")
        Dim elements As MMElements
        Dim dblArr As Double()
        Dim elemCombs As List(Of MMElements)
        Dim elmList As MMElements
        Dim elmMatch As Boolean

        With _sourceFunctionTranslator.XLData
            ' An undimensioned data item reads the array stored under Nothing and writes it along
            ' the row from the standard cell, one column per entry; the loop ends at the upper
            ' bound minus one, so a 5-entry array fills offsets 0 to 3.
            If _dimensions Is Nothing Then
                dblArr = DirectCast(.Item(Nothing), Double())
                For j = 0 To dblArr.GetUpperBound(0) - 1
                    _whereInExcel.Item(Nothing, False).Offset(0, j).Value = dblArr(j)
                Next
            Else
                ' Each data key is matched against every combination of the dimensions; a
                ' combination receives the values when it contains all the key's elements, so a
                ' key with fewer elements fills several rows, e.g. key {A} fills both {A,X} and
                ' {A,Y}.
                elemCombs = _dimensions.AllCombinations
                For i = 0 To .Count - 1
                    elements = .Keys(i)
                    dblArr = DirectCast(.Item(elements), Double())
                    For Each elmList In elemCombs
                        elmMatch = True
                        For Each elem In elements
                            If Not elmList.Contains(elem) Then elmMatch = False
                        Next
                        If elmMatch Then
                            For j = 0 To dblArr.GetUpperBound(0) - 1
                                _whereInExcel.Item(elmList, True).Offset(0, j).Value = dblArr(j)
                            Next
                        End If

                    Next
                Next
            End If
        End With
    End Sub

    Public Function GetWhereMovementInExcel(
       VarName As String, subscriptElements As MMElements, matchElementsExactly As Boolean) As IRange Implements _
       ISourceModelVariable.GetWhereMovementInExcel
        Return GetWhereMovementInExcel(VarName, subscriptElements, matchElementsExactly, TimeAxis.Main)
    End Function
    ''' <summary>
    ''' VarName selects the movement location set; an unknown name throws KeyNotFoundException from
    ''' the dictionary indexer.
    ''' </summary>
    Public Function GetWhereMovementInExcel(
       VarName As String, subscriptElements As MMElements, matchElementsExactly As Boolean, axis As TimeAxis) As IRange _
       Implements ISourceModelVariable.GetWhereMovementInExcel
        If axis = TimeAxis.Main OrElse _mainAxis = axis Then
            Return _whereMovementsInExcel(VarName).Item(subscriptElements, matchElementsExactly)
        Else
            Return _varsOnDifferentAxes(axis).GetWhereMovementInExcel(VarName, subscriptElements, matchElementsExactly)
        End If
    End Function

    Public Function GetWhereMovementsInExcel() As Dictionary(Of String, ISpreadsheetLocations) _
    Implements ISourceModelVariable.GetWhereMovementsInExcel
        Return GetWhereMovementsInExcel(MainAxis)
    End Function

    ''' <summary>
    ''' Creates an empty dictionary when none exists and returns the live dictionary, so changes
    ''' made to it by callers affect this variable.
    ''' </summary>
    Public Function GetWhereMovementsInExcel(axis As TimeAxis) As Dictionary(Of String, ISpreadsheetLocations) _
    Implements ISourceModelVariable.GetWhereMovementsInExcel
        If axis = TimeAxis.Main OrElse axis = _mainAxis Then
            If _whereMovementsInExcel Is Nothing Then _whereMovementsInExcel = New Dictionary(Of String, ISpreadsheetLocations)
            Return _whereMovementsInExcel
        Else
            Return _varsOnDifferentAxes(axis).GetWhereMovementsInExcel()
        End If
    End Function

    Public Sub SetWhereMovements(whereMoves As Dictionary(Of String, ISpreadsheetLocations)) Implements ISourceModelVariable.SetWhereMovements
        SetWhereMovements(whereMoves, TimeAxis.Main)
    End Sub
    ''' <summary>
    ''' Stores the dictionary reference as given rather than copying it.
    ''' </summary>
    Public Sub SetWhereMovements(whereMoves As Dictionary(Of String, ISpreadsheetLocations), axis As TimeAxis) Implements ISourceModelVariable.SetWhereMovements
        If axis = TimeAxis.Main OrElse axis = _mainAxis Then
            _whereMovementsInExcel = whereMoves
        Else
            _varsOnDifferentAxes(axis).SetWhereMovements(whereMoves)
        End If
    End Sub

    Property IsTerminalValue As Boolean Implements ISmartNode.IsTerminalValue, ISourceModelVariable.IsTerminalValue
        Get
            Return _sourceFunctionTranslator.IsTerminalValue
        End Get
        Set(value As Boolean)
            _sourceFunctionTranslator.IsTerminalValue = value
        End Set
    End Property

    ''' <summary>
    ''' Reading flows is allowed only on corkscrews and throws otherwise, while setting is always
    ''' allowed, so lists can be stored before Translate marks the variable as a corkscrew.
    ''' </summary>
    Public Property InFlows As List(Of ISourceModelVariable) Implements ISourceModelVariable.InFlows
        Get
            If IsCorkscrew Then
                Return _inFlows
            Else
                Throw New InvalidOperationException(Name & " is not a corkscrew and so does not have inflows")
            End If
        End Get
        Set(values As List(Of ISourceModelVariable))
            _inFlows = values
        End Set
    End Property

    Public Property OutFlows As List(Of ISourceModelVariable) Implements ISourceModelVariable.OutFlows
        Get
            If IsCorkscrew Then Return _outFlows Else _
            Throw New InvalidOperationException(Name & " is not a corkscrew and so does not have outflows")
        End Get
        Set(values As List(Of ISourceModelVariable))
            _outFlows = values
        End Set
    End Property


    ''' <summary>
    ''' Exposes the standard location set itself, the same object that the Main-axis location calls
    ''' use.
    ''' </summary>
    Public ReadOnly Property Locations As ISpreadsheetLocations Implements ISourceModelVariable.Locations
        Get
            Return _whereInExcel
        End Get
    End Property

    ''' <summary>
    ''' Lists of values per element combination; IsMultiValueInput is True for an input as soon as
    ''' any entry exists.
    ''' </summary>
    Protected _multiValueDimensions As New NullableDictionary(Of MMElements, List(Of Object))

    Public ReadOnly Property IsMultiValueInput As Boolean Implements ISourceModelVariable.IsMultiValueInput
        Get
            If IsInput Then
                Return _multiValueDimensions.Any
            Else
                Return False
            End If

        End Get
    End Property

    Friend ReadOnly Property IsFactor As Boolean Implements ISourceModelVariable.IsFactor
        Get
            If _unit Is Nothing Then Return False
            Return _unit.IsFactor
        End Get
    End Property

    Friend ReadOnly Property IsFlag As Boolean Implements ISourceModelVariable.IsFlag
        Get
            If Units Is Nothing Then
                Return False
            Else
                Return Units.IsFlag
            End If
        End Get
    End Property

    ''' <summary>
    ''' Checked in order: sum-of-above, pivot-linked and element-named variables are never
    ''' placeholders, and neither is any non-input. An input is one unless it is the period-number
    ''' special input or its top group is an inputs, factors or optimisation group; that last test
    ''' needs Group and its UltimateParent set.
    ''' </summary>
    Public ReadOnly Property IsPlaceholder As Boolean Implements ISourceModelVariable.IsPlaceholder
        Get
            If IsSumOfAbove Then
                Return False
            ElseIf HasPivotTableLink Then
                Return False
            ElseIf HasElementNames() Then
                Return False
            ElseIf IsInput Then
                If isSpecialInput() Then
                    ' any variables for which we are defining a named range for the whole cell block
                    Return False
                Else
                    Dim pGp As MMGroup = [Group].UltimateParent
                    Return Not (pGp.IsInputsGroup OrElse pGp.IsFactorsGroup OrElse pGp.IsOptimisationGroup)
                End If
            Else
                Return False
            End If

        End Get
    End Property
    Private Function HasElementNames() As Boolean
        If _sourceFunctionTranslator Is Nothing Then
            Return False
        Else
            Return _sourceFunctionTranslator.HasElementNames
        End If
    End Function
    ''' <summary>
    ''' Walks to the top group; a missing group or top group gives False instead of throwing.
    ''' </summary>
    Friend ReadOnly Property IsOptimisationVariable As Boolean Implements ISourceModelVariable.IsOptimisationVariable
        Get
            Dim pGp As MMGroup
            pGp = Group
            If pGp Is Nothing Then
                Return False
            Else
                pGp = pGp.UltimateParent
                If pGp Is Nothing Then
                    Return False
                Else
                    Return pGp.IsOptimisationGroup
                End If
            End If
        End Get
    End Property
    Private Function isSpecialInput() As Boolean
        Return StandardName = StandardNameEnum.PeriodNumber
    End Function
    ''' <summary>
    ''' With no sign-switch locations the gap is reported twice through telemetry, first with the
    ''' stack trace and then with the variable, and Nothing is returned.
    ''' </summary>
    Friend Function GetWhereSwitchSign(subscriptElements As MMElements, matchElementsExactly As Boolean) As IRange Implements ISourceModelVariable.GetWhereSwitchSign
        If _whereSwitchSignInExcel Is Nothing Then
            Telemetry.SubmitIssue("No sign switch data", [Environment].StackTrace)
            Telemetry.SubmitIssue("Could not find sign switch for " & Name, Me)
            Return Nothing
        Else
            Return _whereSwitchSignInExcel.Item(subscriptElements, matchElementsExactly)
        End If
    End Function

    Friend Sub SetWhereNegativeForReport _
    (elements As MMElements, where As IRange) Implements ISourceModelVariable.SetWhereNegativeForReport
        ' used on a report, and not written to the FAST model
        If where IsNot Nothing Then
            ' A Nothing range is ignored; the location set is created on first use, and entries
            ' are stored on the primary axis under the visible-name rule.
            If _whereSwitchSignInExcel Is Nothing Then _whereSwitchSignInExcel = New SpreadsheetLocations(Me)
            _whereSwitchSignInExcel.StoreNewLocation(where, Name, elements, ShouldHaveVisibleName,
                                                LocationType.SignSwitch, TimeAxis.Primary)
        End If
    End Sub

    Public Function GetMultiValueInputs(dims As MMElements) As List(Of Object) Implements ISourceModelVariable.GetMultiValueInputs
        Return _multiValueDimensions(dims)
    End Function

    Public Sub SetMultiValueInputs(dims As MMElements, values As List(Of Object)) Implements ISourceModelVariable.SetMultiValueInputs
        _multiValueDimensions.Add(dims, values)
    End Sub

    ''' <summary>
    ''' Deletes whole rows from the first to the last main-axis row on the sheet of the first
    ''' standard location found; for a balance the last row includes closing, movement and
    ''' sign-switch rows.
    ''' </summary>
    Public Sub DeleteFromExcel() Implements ISourceModelVariable.DeleteFromExcel
        GetWhereInExcel(Nothing, False).Worksheet.Range(FirstRowInExcel, 0, LastRowInExcel, 0).EntireRow.Delete()
    End Sub
    Public Sub ExtendVisibleNamedRanges(timeperiods As Dictionary(Of TimeAxis, TimePeriod)) Implements ISourceModelVariable.ExtendVisibleNamedRanges
        Dim numPds As Integer
        If IsConstant Then
            'If the variable is constant, then never need to extend it
            'However, a cellref variable may switch to be constant (if a change to a minimum variable causes a 
            ' maximum variable to be set constant). In this event, the cellref variable should NOT go onto any other
            '  period. Therefore names should not be extended.
            Exit Sub
        End If

        ' The period count comes from the entry for the stored axis, which must be present in the
        ' dictionary; each location set is extended to that many periods, and the null-conditional
        ' calls skip sets that were never created.
        numPds = timeperiods(_mainAxis).NumberOfPeriods
        _whereClosingInExcel?.ExtendVisibleNamedRanges(numPds)
        If _whereMovementsInExcel IsNot Nothing Then
            For Each movement In _whereMovementsInExcel
                movement.Value.ExtendVisibleNamedRanges(numPds)
            Next
        End If

        _whereInExcel?.ExtendVisibleNamedRanges(numPds)
        _whereSwitchSignInExcel?.ExtendVisibleNamedRanges(numPds)
    End Sub

    ''' <summary>
    ''' Creates the local collection when missing, then adds each entry under its existing key and
    ''' marks this variable as its UsedBy. Without IgnoreDuplicates every entry is added with no
    ''' presence check; with it, keys already present are skipped.
    ''' </summary>
    Public Sub AddToUsedFunctionsLocal(functionsToAdd As SourceModelVariables, Optional IgnoreDuplicates As Boolean = False) _
    Implements ISourceModelVariable.AddToUsedFunctionsLocal
        If UsedFunctionsLocal Is Nothing Then
            UsedFunctionsLocal = New SourceModelVariables
        End If
        For Each kvp As KeyValuePair(Of VariableNameAndType, ISourceModelVariable) In functionsToAdd
            If Not IgnoreDuplicates OrElse Not UsedFunctionsLocal.ContainsKey(kvp.Key) Then
                UsedFunctionsLocal.Add(kvp.Key, kvp.Value)
                kvp.Value.UsedBy = Me
            End If
        Next

    End Sub

    ''' <summary>
    ''' Set from the hasDependents argument of the full constructor.
    ''' </summary>
    Public Property HasDependents As Boolean Implements ISourceModelVariable.HasDependents

    Public Property StandardName As StandardNameEnum Implements ISourceModelVariable.StandardName
    Public ReadOnly Property IsStandardName As Boolean Implements ISourceModelVariable.IsStandardName
        Get
            Return StandardName <> StandardNameEnum.None
        End Get
    End Property

    Public Property WarnMessage As String Implements ISourceModelVariable.WarnMessage
    ''' <summary>
    ''' True only for a local clone of an input, and then only when this clone itself sits on a
    ''' table sheet.
    ''' </summary>
    Public ReadOnly Property IsLocalCloneOfTableInput As Boolean Implements ISourceModelVariable.IsLocalCloneOfTableInput
        Get
            If IsLocalClone AndAlso OriginalVariableOfLocalClone.IsInput Then
                Return IsOnTableSheet
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property IsOnTableSheet As Boolean Implements ISourceModelVariable.IsOnTableSheet
        Get
            'Careful - could be recursive if model is circular
            If Group Is Nothing Then Return False
            Dim parentGroup As MMGroup = Group.UltimateParent
            If parentGroup Is Nothing Then Return False
            ' Inside the inputs group the variable's own group sets the sheet layout; elsewhere
            ' the top group's layout decides.
            If parentGroup.IsInputsGroup Then
                Return Group.GroupXAxisType = SheetXAxisType.Table
            Else
                Return parentGroup.GroupXAxisType = SheetXAxisType.Table
            End If
        End Get
    End Property

    ''' <summary>
    ''' The base version always throws; only an override can return a balance.
    ''' </summary>
    Public Overridable ReadOnly Property MyBalance As ISourceModelVariable Implements ISourceModelVariable.MyBalance
        Get
            Throw New InvalidOperationException
        End Get
    End Property

    Public Property PutCalculationOnReport As Boolean Implements ISourceModelVariable.PutCalculationOnReport
        Get
            Return _putCalculationOnReport
        End Get
        Set(value As Boolean)
            _putCalculationOnReport = value
        End Set
    End Property

    Public Property TableHeadingRange As IRange Implements ISourceModelVariable.TableHeadingRange

    Public Property ValidValues As List(Of String) Implements ISourceModelVariable.ValidValues

    ''' <summary>
    ''' Set by SetUsedFunctionsLocal and AddToUsedFunctionsLocal to the variable that added this
    ''' one; a later addition by another variable overwrites it.
    ''' </summary>
    Public Property UsedBy As SourceModelVariable Implements ISourceModelVariable.UsedBy

End Class
