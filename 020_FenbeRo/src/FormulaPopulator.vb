' Writes Excel formulas and row labels into the model workbook for each source-model variable.
' Initialise stores the column layout, period counts and formatting flags in shared fields, and
' every later call reads them, so it must run before any populating. PopulateAllFormulas sends
' each variable down a corkscrew, flow or constant path. Each path finds the destination cell,
' builds the formula text with PopulateFormula, writes it with FormulaPutter.SetFormula and adds
' labels through TitleHandler. PopulateFormula walks a token array (the variable's XLFunction),
' turning each "{"-marked reference, lag, lookup or consolidation into addresses and Excel
' function text, and merges ranges summed inside SUM or AVERAGE.
Imports System.Text
Imports ModelMaker.Undo
Imports SpreadsheetGear

''' <summary>
''' Every member is Shared, so the settings from Initialise and the cached title adder are a single
''' copy that every caller reads and overwrites.
''' </summary>
Friend Class FormulaPopulator



#Region "Initialisation"

	''' <summary>
	''' Only copies the layout settings into the shared fields. Label offsets, INDEX column
	''' references and row-length ranges all read these fields, so a populate call made before
	''' Initialise would work from zero columns and a Nothing period dictionary.
	''' </summary>
	Friend Shared Sub Initialise(ByVal NoOfPeriods As Dictionary(Of TimeAxis, Integer), ByVal AddPivotTableCellRef As Boolean, ConstantsColumn As Integer, FirstTimeColumn As Integer,
								 DimensionsColumnSeparate As Boolean, AnchorLocalClones As Boolean, FASTSpacingInFormula As Boolean, LabelColumn As Integer)
		_numberOfPeriods = NoOfPeriods
		_addPivotCellRef = AddPivotTableCellRef
		_inputConstantsColumn = ConstantsColumn
		_firstTimeColumn = FirstTimeColumn
		_dimensionsColumnSeparate = DimensionsColumnSeparate
		' When dimensions have their own column it sits just right of the labels: a label column
		' of 3 gives a dimensions column of 4; otherwise both are 3 and dimension names share the
		' label cell.
		If _dimensionsColumnSeparate Then
			_dimensionsColumn = LabelColumn + 1
		Else
			_dimensionsColumn = LabelColumn
		End If
		_FASTSpacingInFormula = FASTSpacingInFormula
		_anchorLocalClones = AnchorLocalClones
		_labelColumn = LabelColumn
	End Sub

	''' <summary>
	''' Built on first access from the options instance current at that moment and then reused, so
	''' later option changes do not reach an existing adder.
	''' </summary>
	Private Shared ReadOnly Property TitleHandler As TitleAdder
		Get
			If _titleHandler Is Nothing Then
				_titleHandler = New TitleAdder(ModelMakerOptions.Instance)
			End If
			Return _titleHandler
		End Get
	End Property

	''' <summary>
	''' Periods per time axis; referenceEntireRowAsRange and the zero-step column lookups use it to
	''' size a full row of time values.
	''' </summary>
	Private Shared _numberOfPeriods As Dictionary(Of TimeAxis, Integer)
	Private Shared _addPivotCellRef As Boolean
	''' <summary>
	''' Column of constant inputs: used for the label offset of constants and as the INDEX column
	''' when a looked-up or selected precedent is a constant.
	''' </summary>
	Private Shared _inputConstantsColumn As Integer
	''' <summary>
	''' First column holding time values: used for the label offset of flows and as the INDEX column
	''' for non-constant precedents.
	''' </summary>
	Private Shared _firstTimeColumn As Integer
	''' <summary>
	''' Derived in Initialise from the label column and the separate-column flag; MATCH calls search
	''' this column for element names.
	''' </summary>
	Private Shared _dimensionsColumn As Integer
	Private Shared _labelColumn As Integer
	Private Shared _dimensionsColumnSeparate As Boolean
	Private Shared _anchorLocalClones As Boolean
	Private Shared _FASTSpacingInFormula As Boolean
	Private Shared _titleHandler As TitleAdder

#End Region


#Region "Functions to populate formula"

	''' <summary>
	''' Handles each entry of the tree in the dictionary's enumeration order; each entry is
	''' populated on its own, with the whole tree passed along only to resolve the period-number
	''' variable and nested variables.
	''' </summary>
	Friend Shared Sub PopulateAllFormulas(fnTree As SourceModelVariables, UseNamedRangesIfTheyExist As Boolean)
		For Each tFn As KeyValuePair(Of VariableNameAndType, ISourceModelVariable) In fnTree
			privPopulateOneFormula(tFn, fnTree, UseNamedRangesIfTheyExist)
		Next
	End Sub

	''' <summary>
	''' Report lines, sum-of-above rows, inputs and placeholders get no formula here (the empty
	''' branches); corkscrews get their local clones and both balances; everything else takes the
	''' flow path with no base variable.
	''' </summary>
	Friend Shared Sub privPopulateOneFormula(ByVal tFn As KeyValuePair(Of VariableNameAndType, ISourceModelVariable), fnTree As SourceModelVariables, useNamedRangesIfTheyExist As Boolean)
		If tFn.Key.IsReportLine Then
		ElseIf tFn.Value.IsSumOfAbove OrElse tFn.Value.IsInput OrElse tFn.Value.IsPlaceholder Then
		ElseIf tFn.Value.IsCorkscrew Then
			privPopulateCorkscrew(tFn.Value, fnTree, useNamedRangesIfTheyExist)
		Else
			privPopulateFlow(tFn.Value, Nothing, fnTree, useNamedRangesIfTheyExist)
		End If
	End Sub

	''' <summary>
	''' Same dispatch for a bare variable, without the report-line test that needs the key.
	''' </summary>
	Friend Shared Sub privPopulateOneFormula(tFn As ISourceModelVariable, fnTree As SourceModelVariables,
											 useNamedRangesIfTheyExist As Boolean)
		If tFn.IsSumOfAbove OrElse tFn.IsInput OrElse tFn.IsPlaceholder Then
		ElseIf tFn.IsCorkscrew Then
			privPopulateCorkscrew(tFn, fnTree, useNamedRangesIfTheyExist)
		Else
			privPopulateFlow(tFn, Nothing, fnTree, useNamedRangesIfTheyExist)
		End If
	End Sub

	''' <summary>
	''' One element combination (Nothing when undimensioned): looks up the variable's own cell for
	''' those elements and hands it to privPopulate, which throws if no cell is found.
	''' </summary>
	Private Shared Sub privPopulateFlow(value As ISourceModelVariable, fnTree As SourceModelVariables,
										elems As MMElements, useNamedRangesIfTheyExist As Boolean)
		privPopulate(value, Nothing, fnTree, elems, value.GetWhereInExcel(elems, False), useNamedRangesIfTheyExist)
	End Sub


	''' <summary>
	''' Constants go to the constant path; a dimensioned flow is written once per element
	''' combination; an undimensioned flow gets a single row. Afterwards the variable's local clones
	''' are written too.
	''' </summary>
	Private Shared Sub privPopulateFlow(value As ISourceModelVariable, baseVariable As ISourceModelVariable, fnTree As SourceModelVariables, useNamedRangesIfTheyExist As Boolean)
		If value.IsConstant Then
			privPopulateConstant(value, baseVariable, fnTree, useNamedRangesIfTheyExist)
		ElseIf value.HasDimensions() Then
			For Each tElems In value.ElementCombinations(Nothing)
				privPopulateFlow(value, fnTree, tElems, useNamedRangesIfTheyExist)
			Next
		Else
			privPopulateFlow(value, fnTree, Nothing, useNamedRangesIfTheyExist)
		End If
		'now populate the calculations in the intermediate vars on which this variable depends:
		Dim tUsedFnsLocal As SourceModelVariables = value.UsedFunctionsLocal
		' No local clones to write, or the calculation goes onto a report, where
		' PopulateReportFormula rebuilds the local precedents itself.
		If tUsedFnsLocal Is Nothing OrElse value.PutCalculationOnReport Then
			Return
		End If
		' Only local clones are written here; each goes through the per-combination overload,
		' which does not visit that clone's own local clones.
		For Each tChild In From x In tUsedFnsLocal.Values Where x.IsLocalClone()
			If tChild.IsConstant Then
				privPopulateConstant(tChild, baseVariable, fnTree, useNamedRangesIfTheyExist)
			ElseIf tChild.HasDimensions() Then
				For Each tElems2 In tChild.ElementCombinations(Nothing)
					privPopulateFlow(tChild, fnTree, tElems2, useNamedRangesIfTheyExist)
				Next
			Else
				privPopulateFlow(tChild, fnTree, Nothing, useNamedRangesIfTheyExist)
			End If
		Next

	End Sub

	''' <summary>
	''' Splits a constant into one write per element combination, or a single write when it has no
	''' dimensions.
	''' </summary>
	Private Shared Sub privPopulateConstant(value As ISourceModelVariable, baseVariable As ISourceModelVariable, fnTree As SourceModelVariables, useNamedRangesIfTheyExist As Boolean)
		If value.HasDimensions() Then
			For Each tElems In value.ElementCombinations(Nothing)
				privPopulateConstant(value, baseVariable, fnTree, tElems, useNamedRangesIfTheyExist)
			Next
		Else
			privPopulateConstant(value, baseVariable, fnTree, Nothing, useNamedRangesIfTheyExist)
		End If
	End Sub

	''' <summary>
	''' Writes one constant cell. A local clone of a table input becomes a plain link to the
	''' original; anything else gets a formula from PopulateFormula and labels in the label column.
	''' A secondary-axis constant with separate calculations per axis then also has its primary
	''' equivalent written for the same elements.
	''' </summary>
	Private Shared Sub privPopulateConstant(value As ISourceModelVariable, baseVariable As ISourceModelVariable, fnTree As SourceModelVariables, elems As MMElements, useNamedRangesIfTheyExist As Boolean)
		If value Is Nothing Then Throw New ArgumentNullException("value")
		If value.IsLocalCloneOfTableInput Then
			privPopulateLocalCloneOfTableInput(value, elems)
		Else
			' A missing cell is an error here rather than a silent skip, since the label offset
			' below needs a real cell.
			Dim dest As SpreadsheetGear.IRange = value.GetWhereInExcel(elems, False)
			If dest Is Nothing Then
				Throw New InvalidOperationException("Cannot find " & value.Name)
			End If
			' Rows are anchored only for local clones, and only when anchoring local clones was
			' switched on; the period-number variable comes from the tree so period references
			' resolve against it.
			Dim tFormula As String = PopulateFormula(value, elems, dest, dest.Worksheet, False, value.IsLocalClone AndAlso _anchorLocalClones, _FASTSpacingInFormula, value.MainAxis, useNamedRangesIfTheyExist, ReportCreator.getPeriodNumber(fnTree))
			FormulaPutter.SetFormula(dest, tFormula, value)
			' Labels sit left of the constants column: constants in column 5 with labels in column
			' 2 give an offset of -3.
			Dim labelDest As SpreadsheetGear.IRange = dest.Offset(0, _labelColumn - _inputConstantsColumn)
			TitleHandler.InsertLabels(labelDest, elems, value, dest.Font)
			' Only runs when separate calculations per axis are set, so the primary row is not
			' written twice.
			If value.MainAxis = TimeAxis.Secondary AndAlso value.SeparateCalcsForEachAxis Then
				privPopulateFlow(value.PrimaryEquivalent, fnTree, elems, useNamedRangesIfTheyExist)
			End If
		End If
	End Sub

	''' <summary>
	''' The clone's cell just points at the original variable's cell for the same elements, written
	''' as "= " plus a workbook-level address, so no template is expanded.
	''' </summary>
	Private Shared Sub privPopulateLocalCloneOfTableInput(value As ISourceModelVariable, elems As MMElements)
		Dim dest As SpreadsheetGear.IRange = value.GetWhereInExcel(elems, False)
		Dim tFormula As String = "= " & ExcelLocationHelper.WorkbookLevelAddress(value.OriginalVariableOfLocalClone.GetWhereInExcel(elems, False), dest, False, False)
		FormulaPutter.SetFormula(dest, tFormula, value)
		' The offset first moves back to column 0 and then forward, so the label lands at
		' zero-based column _labelColumn - 1 whatever the clone's column: a clone in column 10
		' with label column 3 gives an offset of -8, ending in column 2.
		Dim labelDest As SpreadsheetGear.IRange = dest.Offset(0, -dest.Column + _labelColumn - 1)
		TitleHandler.InsertLabels(labelDest, elems, value, dest.Font)
	End Sub

	''' <summary>
	''' Common writer for flows and closing balances: checks its inputs, builds the formula, writes
	''' it, adds labels and, for a secondary-axis variable with a primary equivalent, writes that
	''' equivalent for the same elements.
	''' </summary>
	Private Shared Sub privPopulate(value As ISourceModelVariable, baseVariable As ISourceModelVariable, fnTree As SourceModelVariables, elems As MMElements, destCell As SpreadsheetGear.IRange, useNamedRangesIfTheyExist As Boolean)
		If value Is Nothing Then Throw New ArgumentNullException("value")
		If destCell Is Nothing Then
			Throw New ArgumentNullException("Cannot find where to put " & value.Name & " with formula " & value.SourceFormula)
		End If
		Dim tFormula As String
		' Report formulas need both the global option and the variable's flag; otherwise the
		' normal template expansion runs, with the same anchoring rule as for constants.
		If ModelMakerOptions.AllowSimpleCalcsReports AndAlso value.PutCalculationOnReport Then
			tFormula = PopulateReportFormula(value, fnTree, destCell, elems)
		Else
			tFormula = PopulateFormula(value, elems, destCell, destCell.Worksheet, False, value.IsLocalClone AndAlso _anchorLocalClones, _FASTSpacingInFormula, value.MainAxis, useNamedRangesIfTheyExist, ReportCreator.getPeriodNumber(fnTree))
		End If
		FormulaPutter.SetFormula(destCell, tFormula, value)
		' Labels sit left of the first time column: time values starting in column 6 with labels
		' in column 2 give an offset of -4.
		Dim labelDest As SpreadsheetGear.IRange = destCell.Offset(0, _labelColumn - _firstTimeColumn)
		TitleHandler.InsertLabels(labelDest, elems, value, destCell.Font)
		If value.MainAxis = TimeAxis.Secondary AndAlso value.PrimaryEquivalent IsNot Nothing Then
			privPopulateFlow(value.PrimaryEquivalent, fnTree, elems, useNamedRangesIfTheyExist)
		End If
	End Sub

	''' <summary>
	''' Writes a corkscrew in a fixed order: local clones first (constants get the corkscrew as base
	''' variable), then the opening-balance variable, then the closing-balance rows.
	''' </summary>
	Private Shared Sub privPopulateCorkscrew(value As ISourceModelVariable, fnTree As SourceModelVariables, useNamedRangesIfTheyExist As Boolean)
		Dim tUsedFnsLocal As SourceModelVariables = value.UsedFunctionsLocal
		If tUsedFnsLocal IsNot Nothing Then
			For Each tChild In From x In tUsedFnsLocal.Values Where x.IsLocalClone()
				If tChild.IsConstant() Then
					privPopulateConstant(tChild, value, fnTree, useNamedRangesIfTheyExist)
				Else
					privPopulateFlow(tChild, Nothing, fnTree, useNamedRangesIfTheyExist)
				End If
			Next
		End If
		' The opening balance is a separate variable reached through a pointer, so it takes the
		' full flow path, local clones included.
		privPopulateOpeningBalance(value, fnTree, useNamedRangesIfTheyExist)
		' Closing rows are written in the corkscrew's own slots, found through
		' GetWhereClosingInExcel rather than GetWhereInExcel.
		privPopulateClosingBalance(value, fnTree, useNamedRangesIfTheyExist)
	End Sub

	''' <summary>
	''' One closing row per element combination, or one row when undimensioned; privPopulate throws
	''' when a closing cell cannot be found.
	''' </summary>
	Private Shared Sub privPopulateClosingBalance(value As ISourceModelVariable, fnTree As SourceModelVariables, useNamedRangesIfTheyExist As Boolean)
		If value.HasDimensions Then
			For Each tElems In value.ElementCombinations(Nothing)
				privPopulate(value, Nothing, fnTree, tElems, value.GetWhereClosingInExcel(tElems, False), useNamedRangesIfTheyExist)
			Next
		Else
			privPopulate(value, Nothing, fnTree, Nothing, value.GetWhereClosingInExcel(Nothing, False), useNamedRangesIfTheyExist)
		End If
	End Sub

	''' <summary>
	''' Nothing happens when no opening-balance variable is linked.
	''' </summary>
	Private Shared Sub privPopulateOpeningBalance(value As ISourceModelVariable, fnTree As SourceModelVariables, useNamedRangesIfTheyExist As Boolean)
		Dim tVar As ISourceModelVariable
		tVar = value.OpeningBalancePointer
		If tVar IsNot Nothing Then
			privPopulateFlow(tVar, Nothing, fnTree, useNamedRangesIfTheyExist)
		End If
	End Sub

#End Region

	''' <summary>
	''' Builds the final cell text for a variable. Data variables give NA(); a local clone of a
	''' placeholder that has no cell gives an empty string. Otherwise the normal or opening template
	''' is expanded, and only results that are not raw inputs or placeholders get an "=" prefix.
	''' </summary>
	Friend Shared Function PopulateFormula(ByVal baseFunction As ISourceModelVariable, ByVal subscriptElementsLhs As MMElements,
										   destCell As SpreadsheetGear.IRange, destSheet As SpreadsheetGear.IWorksheet,
										   Optional ByVal openingFormula As Boolean = False, Optional ByVal anchorRows As Boolean = False, Optional FASTSpacingInFormula As Boolean = False,
										   Optional mainAxis As TimeAxis = TimeAxis.Main, Optional useNamedRangesForRefsIfTheyExist As Boolean = False, Optional periodNumberVar As ISourceModelVariable = Nothing) As String
		' Inputs are written without the tree at hand, so they use the period variable the placers share.
		If periodNumberVar Is Nothing Then periodNumberVar = ExcelLocationHelper.ModelPeriodVariable
		' Returned without any "=" prefix, unlike calculated formulas.
		If baseFunction.IsData Then
			Return "NA()"
		End If
		Dim tXL As String()
		If openingFormula Then
			tXL = baseFunction.XLFunctionOpening
		Else
			tXL = baseFunction.XLFunction
		End If
		' A clone whose placeholder original was never placed has nothing to point at, so the cell
		' is left blank.
		If baseFunction.IsLocalClone AndAlso
			baseFunction.OriginalVariableOfLocalClone.IsPlaceholder AndAlso
			baseFunction.OriginalVariableOfLocalClone.GetWhereInExcel(Nothing, False) Is Nothing Then
			Return ""
		End If
		Dim tFormula As String = PopulateFormula(baseFunction, tXL,
												 subscriptElementsLhs, destCell, destSheet, openingFormula, anchorRows, mainAxis, FASTSpacingInFormula, useNamedRangesForRefsIfTheyExist, periodNumberVar)
		' Plain inputs and placeholders keep their expanded text as is, so a literal value is not
		' turned into a formula.
		If baseFunction.IsInput AndAlso
				Not baseFunction.IsInputExpression Then
			Return tFormula
		End If
		If baseFunction.IsPlaceholder Then
			Return tFormula
		End If
		' The inner expansion can already return "=..." (for example a quoted input that held a
		' formula), so the prefix is not doubled.
		If tFormula.StartsWith("=") Then
			Return tFormula
		End If
		' With spacing on, the inner expansion normally starts with a space, giving "= A1 + B1"; a
		' result without one gets "= " added. Without spacing "A1+B1" becomes "=A1+B1".
		If FASTSpacingInFormula AndAlso Not tFormula.StartsWith(" ") Then
			Return "= " & tFormula
		Else
			Return "=" & tFormula
		End If
	End Function

	''' <summary>
	''' Expands a token array into formula text. Tokens after "{" are references or special
	''' functions; each handler moves the index i itself, and other tokens are copied literally.
	''' Between a SUM or AVERAGE and its balancing ")", references are collected in
	''' dimensionItemsToSum and written out as one consolidated range when the brackets close. Any
	''' leftover is flushed after the loop, and unbalanced "(" are closed at the end.
	''' </summary>
	Friend Shared Function PopulateFormula(ByVal baseFunction As ISourceModelVariable, ByVal formulaTemplate As String(), ByVal subscriptElementsLhs As MMElements,
										   destCell As SpreadsheetGear.IRange, destSheet As SpreadsheetGear.IWorksheet,
										   ByVal openingFormula As Boolean, ByVal anchorRows As Boolean,
										   ByVal mainAxis As TimeAxis, addSpacesBetweenFormulaElements As Boolean, useNamedRangesForRefsIfExist As Boolean, periodNumberVar As ISourceModelVariable) As String

		' A single quoted token on an input is literal text: the token "abc" wrapped in double
		' quotes returns abc, with all leading and trailing quote characters trimmed.
		If formulaTemplate IsNot Nothing AndAlso
		   formulaTemplate.Length = 1 AndAlso
		   formulaTemplate(0).StartsWith("""") AndAlso
		   formulaTemplate(0).EndsWith("""") AndAlso
		   baseFunction.IsInput Then
			Return formulaTemplate(0).TrimEnd(""""c).TrimStart(""""c)
		End If
		Dim tString As New StringBuilder
		Dim i As Integer = 0
		Dim tTemplateItem As String
		' -1 means no SUM is open; otherwise the token index of the open SUM, used for bracket
		' counting.
		Dim whereSumStarts As Integer = -1
		Dim whereAverageStarts As Integer = -1
		' References met inside an open SUM or AVERAGE, waiting to be merged into ranges by
		' consolidateRangesForSum.
		Dim dimensionItemsToSum As New List(Of String)
		Dim destSheetName As String = destSheet.Name
		Dim summing As Boolean
		Dim averaging As Boolean
		Dim addSpacesForMore As Boolean
		Dim dummy As String()
		' Never changed below; every helper is asked for closing-balance cells where a reference
		' is to a balance.
		Dim returnClosing As Boolean = True
		' Repeated here because this overload is also reached directly and recursively, not only
		' through the wrapper above.
		If baseFunction.IsData Then
			Return "NA()"
		End If

		If formulaTemplate Is Nothing Then
			Return ""
		End If

		' A [CLOSING] template is just the address of a non-local precedent's closing cell for the
		' same elements; the precedent's name is the third token and nothing else in the template
		' is read.
		If formulaTemplate(0) = "[CLOSING]" Then
			Dim tClosing As SpreadsheetGear.IRange = baseFunction.UsedFunctionsNotLocal.ItemByName(formulaTemplate(2), False).GetWhereClosingInExcel(subscriptElementsLhs, True)
			Dim tSpace As String
			If addSpacesBetweenFormulaElements Then
				tSpace = " "
			Else
				tSpace = ""
			End If
			Return tSpace & ExcelLocationHelper.ExcelAddressOf(tClosing, destSheetName, anchorRows, False, False)
		End If

		' Runs at least once and ends when i passes the last token; every branch must move i
		' forward or the same token is read again.
		Do
			' A leading space is written once, before the first token; addSpacesForMore then
			' allows spaces between later elements.
			If addSpacesBetweenFormulaElements Then
				addSpacesForMore = True
				If i = 0 Then
					tString.Append(" ")
				End If
			End If
			' "{" starts a reference; the token after it chooses the handler, compared in upper
			' case.
			If formulaTemplate(i) = "{" Then
				i += 1
				tTemplateItem = formulaTemplate(i)
				Select Case tTemplateItem.ToUpper
					' The handler reads its own arguments and moves i past them through its ByRef
					' parameter.
					Case "LATER COLUMN", "EARLIER COLUMN"
						tString.Append(processEarlierLaterColumn(openingFormula, returnClosing, baseFunction, formulaTemplate, subscriptElementsLhs, destCell, destSheetName, anchorRows, mainAxis, tTemplateItem, i))
					Case "ME LAG 1"
						'this bit is because the compulsory SUM( puts the brackets in the wrong place, and we can't put it there
						'if lagging one and using LAG1( instead of £NPV on the interwebs
						If summing OrElse averaging Then
							'this sum has to be included as a separate item in formulaTemplate. Easiest thing is to stash it here while continue with the SUM function call,
							'but i skips forwards
							dimensionItemsToSum.Add("ME LAG 1(" & formulaTemplate(i + 4) & ")")
							' Skips the rest of the lag call's tokens so the main loop resumes
							' after it; the lagged name, four tokens on, was stashed above.
							i += 7
						Else
							' Outside a SUM the lag becomes a direct reference to the previous
							' period, with i moved by the handler.
							tString.Append(processMeLag1(openingFormula, returnClosing, baseFunction, formulaTemplate, subscriptElementsLhs, destCell, destSheetName, anchorRows, mainAxis, i))
						End If
					' The running range from the first period to the previous one; inside a SUM it
					' is stashed as a marker for consolidateRangesForSum to expand.
					Case "ME LAG ALL"
						'once again, brackets end up in the wrong place
						If summing OrElse averaging Then
							dimensionItemsToSum.Add("ME LAG ALL")
						Else
							tString.Append(processMeLagAll(destCell, anchorRows))
						End If
						i += 4
					Case "ME FWD 1"
						tString.Append(processMeFwd1(openingFormula, returnClosing, baseFunction, formulaTemplate, subscriptElementsLhs, destCell, destSheetName, anchorRows, mainAxis, i))
					' The variable's own location (looked up with the flag True) as a relative A1
					' address; inside SUM or AVERAGE a comma follows so the next item is a
					' separate argument.
					Case "ME OPENING"
						tString.Append(baseFunction.GetWhereInExcel(subscriptElementsLhs, True, mainAxis).GetAddress(False, False, ReferenceStyle.A1, False, Nothing))
						i += 4
						If summing OrElse averaging Then
							tString.Append(",")
						End If
					' The destination cell's own relative address.
					Case "THISCELL"
						tString.Append(destCell.GetAddress(False, False, ReferenceStyle.A1, False, Nothing))
						i += 2
					' The token after SPECIFIC AXIS is read as an integer and cast to a TimeAxis
					' value for the nested expansion.
					Case "SPECIFIC AXIS"
						Dim newAxis As TimeAxis = CType(CInt(formulaTemplate(i + 1)), TimeAxis)
						tString.Append(PopulateFormula(baseFunction, dummy, subscriptElementsLhs, destCell, destSheet, openingFormula, anchorRows, newAxis, addSpacesBetweenFormulaElements, useNamedRangesForRefsIfExist, periodNumberVar))
					' The full rows of every listed item are consolidated into one address. If a
					' SUM was open, its stashed items are dropped and summing ends, since this
					' range replaces them.
					Case "ALLVALUES"
						i += 1
						tString.Append(terminalValueFn(formulaTemplate, i, baseFunction, periodNumberVar, subscriptElementsLhs, destSheetName))
						If summing Then
							dimensionItemsToSum = New List(Of String)
							summing = False
						End If
					' Absolute address of the last cell of the named precedent's row; i jumps past
					' the function's seven tokens.
					Case "FINALVALUE"
						tString.Append(finalValue(baseFunction, formulaTemplate, i + 1, subscriptElementsLhs, mainAxis))
						i += 7
					' Consolidates the one named array item; a closing "}" right after the
					' function is consumed as well so it is not copied into the formula.
					Case "ARRAYVALUES"
						tString.Append(arrayValue(baseFunction, formulaTemplate, i + 1, subscriptElementsLhs, mainAxis, destCell, destSheetName, anchorRows))
						i += 3
						If i < formulaTemplate.Length AndAlso formulaTemplate(i) = "}" Then
							i += 1
						End If
					' Text of the current element combination, quoted unless numeric or a date.
					Case "ELEMENTNAME"
						tString.Append(elementNames(subscriptElementsLhs))
						i += 2
					' Builds an INDEX/MATCH lookup from the precedent, match value and dimension
					' that follow; i skips the five tokens used.
					Case "LOOKUP"
						tString.Append(lookupFunction(baseFunction, formulaTemplate, i + 1, subscriptElementsLhs, returnClosing, destCell, destSheetName, anchorRows, 0, mainAxis))
						i += 5
					' The three tokens after INTERSECT are, in order, the precedent name, the
					' value matched down the rows and the value matched across the header.
					Case "INTERSECT"
						tString.Append(intersectOfTable(baseFunction, destCell, destSheet.Name, anchorRows, 0, mainAxis, formulaTemplate(i + 2), formulaTemplate(i + 3), formulaTemplate(i + 1)))
						i += 5
					' The handler can change stepsToSkip by reference; a precedent with no arrays
					' surfaces as NoArraysException and is turned into a message naming that
					' variable.
					Case "SELECT"
						Dim stepsToSkip As Integer = 4
						Try
							tString.Append(selectSubscriptIndexFunction(baseFunction, formulaTemplate, i + 1, subscriptElementsLhs, returnClosing, destCell, destSheetName, anchorRows, 0, stepsToSkip))
						Catch ex As NoArraysException
							Throw New CalmetoReportException("'" & ex.OffendingVar.Name & "' does not vary by any array, and so you cannot apply the SELECT function to it.", baseFunction)
						End Try

						i += stepsToSkip
					' Any other name is a precedent reference such as precedent:LABA.
					Case Else
						'this deals with things like, precedent:LABA
						Dim tPrecName As String = tTemplateItem
						If summing OrElse averaging Then
							'if sum starts, and we are summing all mixed in with the subscriptRange
							'this sum has to be included as a separate item in formulaTemplate. Easiest thing is to stash it here while we continue with the
							'SUM function call, but i skips forwards
							dimensionItemsToSum.Add(tPrecName)
							' Together with the increment below, i moves two tokens, past the name
							' and its "}", as in the non-summing path.
							i += 1

						Else
							' A named range when enabled and set on the precedent, otherwise a
							' cell address relative to the destination.
							tString.Append(cellAddressOrNamedRangeRef(baseFunction, tPrecName, formulaTemplate, subscriptElementsLhs, destCell, i, destSheetName, returnClosing, anchorRows, useNamedRangesForRefsIfExist))

						End If

						' Moves off the name; a following "}" is consumed so it is not copied as
						' literal text.
						i += 1
						If i <= UBound(formulaTemplate) AndAlso formulaTemplate(i) = "}" Then

							i += 1
						End If
				End Select
				' Spaces after references are left out inside SUM or AVERAGE, where the
				' consolidated range is written in one go.
				If addSpacesBetweenFormulaElements And addSpacesForMore AndAlso Not summing AndAlso Not averaging Then
					tString.Append(" ")
				End If
			Else
				' The token after ExcelLink becomes its single argument; AppendLine puts a line
				' break after the closing bracket.
				If formulaTemplate(i) = "ExcelLink" Then
					i += 1
					tString.Append("ExcelLink")
					tString.Append("(")
					tString.Append(formulaTemplate(i))
					tString.AppendLine(")")
				Else
					' A new SUM flushes any items still stashed from an earlier one, closes it and
					' joins with " + ", then opens "SUM(" with an empty list; the template's own
					' "(" that follows is not copied.
					If formulaTemplate(i) = "SUM" Then
						summing = True
						whereSumStarts = i
						If dimensionItemsToSum.Any() Then
							'append the item to be summed if we are summing mixed in with the subscriptRange on which we are looping
							tString.Append(ExcelLocationHelper.consolidateRangesForSum(baseFunction, dimensionItemsToSum, subscriptElementsLhs, formulaTemplate, i,
								   returnClosing, destCell, destSheetName, anchorRows, 0, mainAxis, False))
							'append a space if that's what's necessary
							If addSpacesBetweenFormulaElements Then
								tString.Append(" ")
							End If
							' Now close the SUM and get ready to sum the other ranges mixed in with the subscript range on which we are looping
							tString.Append(") + ")
						End If
						dimensionItemsToSum = New List(Of String)
						tString.Append(formulaTemplate(i)).Append("(")
						If addSpacesForMore Then
							If addSpacesBetweenFormulaElements Then
								tString.Append(" ")
							End If
						End If
					End If
					' Same flushing and opening as for SUM, writing "AVERAGE(" instead.
					If formulaTemplate(i) = "AVERAGE" Then
						averaging = True
						whereAverageStarts = i


						If dimensionItemsToSum.Any() Then
							'append the item to be summed if we are summing mixed in with the subscriptRange on which we are looping

							tString.Append(ExcelLocationHelper.consolidateRangesForSum(baseFunction, dimensionItemsToSum, subscriptElementsLhs, formulaTemplate, i,
								   returnClosing, destCell, destSheetName, anchorRows, 0, mainAxis, False))
							'append a space if that's what's necessary
							If addSpacesBetweenFormulaElements Then
								tString.Append(" ")
							End If
							' Now close the SUM and get ready to sum the other ranges mixed in with the subscript range on which we are looping
							tString.Append(") + ")
						End If
						dimensionItemsToSum = New List(Of String)
						tString.Append(formulaTemplate(i)).Append("(")
						If addSpacesForMore Then
							If addSpacesBetweenFormulaElements Then
								tString.Append(" ")
							End If
						End If
					End If
					' While a SUM or AVERAGE is open, ordinary tokens are not copied; the open
					' call closes once the "(" and ")" tokens from its start to here balance.
					' Example: SUM ( { REVENUE } ) stashes REVENUE, and at the final ")" writes
					' "SUM(", REVENUE's consolidated range and ")".
					If summing Or averaging Then
						If (averaging AndAlso bracketsClosedForAverage(whereAverageStarts, formulaTemplate, i)) OrElse
						   (summing AndAlso bracketsClosedForSum(whereSumStarts, formulaTemplate, i) AndAlso Not nextSymbolIsPlusOrSUM(formulaTemplate, i)) Then
							tString.Append(ExcelLocationHelper.consolidateRangesForSum(baseFunction, dimensionItemsToSum, subscriptElementsLhs, formulaTemplate, i,
							   returnClosing, destCell, destSheetName, anchorRows, 0, mainAxis, False))
							dimensionItemsToSum = New List(Of String)
							If addSpacesBetweenFormulaElements Then
								tString.Append(" ")
							End If

							tString.Append(")")
							' The closing ")" was just written, so only a different closing token,
							' such as an operator, is copied after it.
							If formulaTemplate(i) <> ")" Then
								tString.Append(formulaTemplate(i))
							End If
							summing = False
							averaging = False
							whereSumStarts = -1
							whereAverageStarts = -1
						End If

					Else

						Dim tText As String = formulaTemplate(i)
						' With pivot references on, a quoted token starting PVT loses its first
						' and last characters: a six-character token made of PVT1 inside quotes
						' becomes PVT1.
						If tText.StartsWith("""PVT") AndAlso _addPivotCellRef Then
							'for pivot cell references, the M1 reference will have the address of this cell in the left reference,
							'but the right one will be another cell, which is the reference of the axis itself, plus the top level of the element
							'in the hierarchy
							tString.Append(Mid(tText, 2, Len(tText) - 2))
						Else
							tString = tString.Append(formulaTemplate(i))
						End If

					End If
					' Spaces follow a token unless it is the last one or starts with a capital A
					' to Z and is followed directly by "(", so "MAX" "(" stays "MAX(".
					Dim tPrefix As String = Left(formulaTemplate(i), 1)
					If Not summing AndAlso Not averaging Then
						If addSpacesForMore Then
							If addSpacesBetweenFormulaElements AndAlso i < UBound(formulaTemplate) Then
								If Not (Asc(tPrefix) >= 65 AndAlso Asc(tPrefix) <= 90 AndAlso formulaTemplate(i + 1) = "(") Then 'brackets
									tString.Append(" ")
								End If
							End If
						End If
					End If
				End If
				i += 1
			End If
		Loop While i <= UBound(formulaTemplate)
		' A SUM or AVERAGE still open when the tokens run out gets its stashed items consolidated
		' and its bracket closed here.
		If dimensionItemsToSum.Any() Then
			tString.Append(ExcelLocationHelper.consolidateRangesForSum(baseFunction, dimensionItemsToSum, subscriptElementsLhs, formulaTemplate, i,
							   returnClosing, destCell, destSheetName, anchorRows, 0, mainAxis, False))
			If addSpacesBetweenFormulaElements Then
				tString.Append(" ")
			End If
			tString.Append(")")
		End If
		' Any "(" still unbalanced in the finished text is closed at the end.
		closeBracketsIfNecessary(tString, baseFunction)
		Return tString.ToString()
	End Function

	''' <summary>
	''' False on the AVERAGE token itself (start not before i); otherwise true when the bracket
	''' tokens from the start through i balance.
	''' </summary>
	Private Shared Function bracketsClosedForAverage(whereAverageStarts As Integer, formulaTemplate As String(), i As Integer) As Boolean
		If whereAverageStarts >= i Then
			Return False
		Else
			Return netZeroBracketsFromTo(whereAverageStarts, i, formulaTemplate)
		End If
	End Function

	''' <summary>
	''' Counts only tokens that are exactly "(" or ")", both ends included, so a token such as
	''' "MAX(" does not count.
	''' </summary>
	Private Shared Function netZeroBracketsFromTo(fromStart As Integer, toEnd As Integer, formulaTemplate As String()) As Boolean
		Dim counter As Integer
		For j = fromStart To toEnd
			If formulaTemplate(j) = "(" Then counter += 1
			If formulaTemplate(j) = ")" Then counter -= 1
		Next
		Return counter = 0
	End Function

	''' <summary>
	''' Same rule as for AVERAGE: never true on the SUM token itself.
	''' </summary>
	Private Shared Function bracketsClosedForSum(whereSumStarts As Integer, formulaTemplate As String(), i As Integer) As Boolean
		If whereSumStarts >= i Then
			Return False
		Else
			Return netZeroBracketsFromTo(whereSumStarts, i, formulaTemplate)
		End If
	End Function

	''' <summary>
	''' Counts bracket characters across the whole text, including ones inside quoted match
	''' patterns. "SUM(A1:A3" gets one ")" added; more ")" than "(" is reported as a formula error
	''' for the variable.
	''' </summary>
	Private Shared Sub closeBracketsIfNecessary(resultStr As StringBuilder, baseVariable As ISourceModelVariable)
		Dim num As Integer
		Dim s As String = resultStr.ToString()
		For j = 0 To s.Length - 1
			If s.Chars(j) = "("c Then num += 1
			If s.Chars(j) = ")"c Then num -= 1
		Next
		If num > 0 Then
			resultStr.Append(")"c, num)
		ElseIf num < 0 Then
			Throw New CalmetoFormulaException(baseVariable, "Could not work out the brackets for " & baseVariable.SourceFormula)
		End If

	End Sub

	''' <summary>
	''' Looks from the current token onward, skipping null or blank tokens; true only when the first
	''' other token is "+" or "SUM", false when the tokens run out.
	''' </summary>
	Private Shared Function nextSymbolIsPlusOrSUM(formulaTemplate As String(), i As Integer) As Boolean
		Dim numSymbols As Integer = formulaTemplate.Length
		Dim thisSymbol As Integer = i
		Do While thisSymbol < numSymbols
			Dim tSymbol As String = formulaTemplate(thisSymbol)
			If String.IsNullOrWhiteSpace(tSymbol) Then
				'don't do anything. white space does not mean anything
			Else
				Return tSymbol = "+" OrElse tSymbol = "SUM"
			End If
			thisSymbol += 1
		Loop
		Return False
	End Function

	''' <summary>
	''' A named range is used only when the option is on and the resolved precedent asks for it;
	''' otherwise the name becomes a cell reference with no column offset.
	''' </summary>
	Private Shared Function cellAddressOrNamedRangeRef(baseFunction As ISourceModelVariable, precedentName As String, formulaTemplate As String(), subscriptElementsLhs As MMElements, destCell As SpreadsheetGear.IRange, i As Integer, destSheetName As String, returnClosing As Boolean, anchorRows As Boolean, useNamedRangesForRefsIfExist As Boolean) As String
		If useNamedRangesForRefsIfExist Then
			Dim tPrec As KeyValuePair(Of VariableNameAndType, ISourceModelVariable) = ExcelLocationHelper.precedentFromNameAndElems(baseFunction, precedentName, subscriptElementsLhs)
			If tPrec.Value IsNot Nothing AndAlso tPrec.Value.UseNamedRangeInsteadOfCellRef Then
				Return tPrec.Value.GetAssociatedNamedRange(subscriptElementsLhs).Name
			End If
		End If
		Return ExcelLocationHelper.ConvertLineItemNameToReference(baseFunction, precedentName,
																  subscriptElementsLhs, formulaTemplate, i, returnClosing, destCell, destSheetName, anchorRows, 0)
	End Function

	''' <summary>
	''' Consolidates the single array item at i, closing brackets when the next token is "}";
	''' closing cells are always requested.
	''' </summary>
	Private Shared Function arrayValue(ByVal baseFunction As ISourceModelVariable, ByVal formulaTemplate As String(), ByVal i As Integer,
									   ByVal subscriptElementsLhs As MMElements, ByVal mainAxis As TimeAxis,
									   destCell As SpreadsheetGear.IRange, destSheetName As String, anchorRows As Boolean) As String

		Dim closeBrackets As Boolean
		If formulaTemplate(i + 1) = "}" Then
			closeBrackets = True
		Else
			closeBrackets = False
		End If


		Dim tAsList As New List(Of String) From {
			formulaTemplate(i)}

		Return ExcelLocationHelper.consolidateRangesForSum(baseFunction, tAsList, subscriptElementsLhs, formulaTemplate, i, True, destCell, destSheetName, anchorRows, 0, mainAxis, closeBrackets)

	End Function


	''' <summary>
	''' Nothing gives an empty string. Numeric and date elements are written bare so Excel treats
	''' them as values, and anything else is wrapped in double quotes as a text literal; the first
	''' element alone decides which.
	''' </summary>
	Private Shared Function elementNames(elems As MMElements) As String
		If elems Is Nothing Then
			Return ""
		End If
		Dim element As MMElement = elems.First
		If TypeOf element Is MMElementNumeric Then
			Return elems.ToString
		End If
		If TypeOf element Is MMElementDate Then
			Return elems.ToString
		End If
		Return """" & elems.ToString & """"
	End Function

	''' <summary>
	''' The next period's value. A bare ME FWD 1, with ")" three tokens on, is the cell one column
	''' right of the destination; otherwise the name four tokens on is referenced one column to the
	''' right after rejecting constants. An opening-balance formula may not look forward.
	''' </summary>
	Private Shared Function processMeFwd1(openingFormula As Boolean, returnClosing As Boolean,
										  baseFunction As ISourceModelVariable, formulaTemplate As String(),
										  subscriptElementsLHS As MMElements, destCell As SpreadsheetGear.IRange,
										  destSheetName As String, anchorRows As Boolean, mainAxis As TimeAxis, ByRef i As Integer) As String
		Dim tStr As New StringBuilder
		If openingFormula Then
			Throw New CalmetoReportException("Error in the formula for " & baseFunction.Name & ". You cannot refer to the next value of an opening balance in the formula for an opening balance")
		End If
		If formulaTemplate(i + 3) = ")" Then
			tStr.Append(destCell.Offset(0, 1).GetAddress(False, False, ReferenceStyle.A1, False, Nothing))
			i += 4
		Else
			Dim tVarName As String = formulaTemplate(i + 4)
			checkIfConstant(baseFunction, tVarName)

			tStr.Append(
				   ExcelLocationHelper.ConvertLineItemNameToReference(baseFunction, tVarName,
																  subscriptElementsLHS, formulaTemplate, i, returnClosing, destCell, destSheetName,
																  anchorRows, 1))


			' Increments before testing, so i stops on the first ")" after the current token and
			' then steps past it.
			Do
				i += 1
			Loop While formulaTemplate(i) <> ")"
			i += 1
		End If
		Return tStr.ToString
	End Function

	''' <summary>
	''' A range from the previous period's cell with an absolute column to the same cell with a
	''' relative column: for a destination in H10 without row anchoring this is $G10:G10.
	''' </summary>
	Private Shared Function processMeLagAll(destCell As SpreadsheetGear.IRange, anchorRows As Boolean) As String
		Dim tStr As New StringBuilder
		Dim tCurr As SpreadsheetGear.IRange = destCell.Offset(0, -1)
		'get an anchored address to the whole range
		tStr.Append(tCurr.GetAddress(anchorRows, True, ReferenceStyle.A1, False, Nothing))
		tStr.Append(":")
		tStr.Append(tCurr.GetAddress(anchorRows, False, ReferenceStyle.A1, False, Nothing))
		Return tStr.ToString
	End Function

	''' <summary>
	''' The previous period's value. In a normal formula a bare lag is the cell one column left and
	''' a named lag uses column offset -1. In an opening formula the bare lag reads one column left
	''' and several rows down.
	''' </summary>
	Private Shared Function processMeLag1(openingFormula As Boolean, returnClosing As Boolean, baseFunction As ISourceModelVariable,
										  formulaTemplate As String(), subscriptElementsLHS As MMElements,
										  destCell As SpreadsheetGear.IRange, destSheetName As String, anchorRows As Boolean,
										  mainAxis As TimeAxis, ByRef i As Integer) As String

		Dim tStr As New StringBuilder
		If openingFormula Then
			If formulaTemplate(i + 3) = ")" Then
				' Rows down are (1 + number of flows) times the number of element combinations: 2
				' flows and 3 combinations give 9 rows down.
				tStr.Append(destCell.Offset((1 + baseFunction.NumberOfFlows) * baseFunction.TotalCombinationsAcrossAllDimensions,
											-1).GetAddress(False, False, ReferenceStyle.A1, False, Nothing))
				i += 4
			Else
				Dim tVarName As String = formulaTemplate(i + 4)
				checkIfConstant(baseFunction, tVarName)
				tStr.Append(
					ExcelLocationHelper.ConvertLineItemNameToReference(baseFunction, tVarName,
																subscriptElementsLHS, formulaTemplate, i, returnClosing, destCell, destSheetName, anchorRows, -1))

				Do
					i += 1
				Loop While formulaTemplate(i) <> ")"
				i += 1
			End If
		Else
			If formulaTemplate(i + 3) = ")" Then
				tStr.Append(destCell.Offset(0, -1).GetAddress(False, False, ReferenceStyle.A1, False, Nothing))
				i += 4
			Else
				Dim tVarName As String = formulaTemplate(i + 4)
				checkIfConstant(baseFunction, tVarName)
				tStr.Append(
				ExcelLocationHelper.ConvertLineItemNameToReference(baseFunction, tVarName,
														   subscriptElementsLHS, formulaTemplate, i, returnClosing, destCell, destSheetName, anchorRows, -1))

				Do
					i += 1
				Loop While formulaTemplate(i) <> ")"
				i += 1
			End If
		End If
		Return tStr.ToString
	End Function

	''' <summary>
	''' Names not found among the used functions pass unchecked; only a found constant is rejected,
	''' since a constant has no other periods.
	''' </summary>
	Private Shared Sub checkIfConstant(baseFunction As ISourceModelVariable, laggedVarName As String)
		Dim laggedVar As ISourceModelVariable = baseFunction.UsedFunctions.ItemByName(laggedVarName, False)
		If laggedVar IsNot Nothing Then
			If laggedVar.IsConstant Then
				Throw New CalmetoReportException("You cannot get the next or previous value of '" & laggedVarName & "' because it is a constant.", baseFunction)
			End If
		End If
	End Sub

	''' <summary>
	''' A span of periods of a precedent. The first argument starts with T or F (column offset 0 or
	''' 1) and the rest is a step count or a variable name. LATER COLUMN counts forward, EARLIER
	''' COLUMN backward. A variable step gives an OFFSET range, a step of 0 a range to the row's end
	''' or start, and any other number a fixed-width range.
	''' </summary>
	Private Shared Function processEarlierLaterColumn(ByVal openingFormula As Boolean, returnClosing As Boolean, ByVal baseFunction As ISourceModelVariable,
										  ByVal formulaTemplate As String(), ByVal subscriptElementsLHS As MMElements,
										  destCell As SpreadsheetGear.IRange, destSheetName As String,
										  ByVal anchorRows As Boolean, ByVal mainAxis As TimeAxis, ByVal precedentName As String, ByRef i As Integer) As String
		Dim tStr As New StringBuilder
		Dim backwards As Boolean = precedentName.ToUpper() = "LATER COLUMN"
		Dim stepBackDescriptor As ISourceModelVariable
		Dim referencingFn As ISourceModelVariable
		Dim steppingBackVariable As Boolean
		Dim steppingBackNumber As Integer
		Dim columnOffset As Integer
		Dim nextParam As String
		i += 1
		' Only the first character is tested, so the rest of the token carries the step.
		Dim tTrue As String = Left(formulaTemplate(i), 1)
		Select Case tTrue


			Case "T" '"Earlier column(TNOW,..." OR "later column(TNOW,..."
				columnOffset = 0
			Case "F"

				columnOffset = 1

			Case Else
				Throw New ArgumentException("Look ahead argument needs to be true or false, not " & formulaTemplate(i))
		End Select
		'stepbackdescriptor needs to be this OR be a number of steps to take
		nextParam = Mid(formulaTemplate(i), 2)
		' A numeric step is positive for LATER COLUMN and negated for EARLIER COLUMN.
		If IsNumeric(nextParam) Then
			If backwards Then
				steppingBackNumber = CInt(nextParam)
			Else
				steppingBackNumber = -1 * CInt(nextParam)
			End If

			steppingBackVariable = False
			stepBackDescriptor = Nothing
		Else
			steppingBackVariable = True
			Dim t As SourceModelVariables = baseFunction.UsedFunctions
			If t Is Nothing Then
				Throw New CalmetoReportException("Could not find the used functions for " & baseFunction.Name, baseFunction)
			End If
			stepBackDescriptor = t.ItemByName(nextParam, False)
		End If
		' Four tokens on is the name of the variable whose values are taken.
		i += 4
		Dim r As SourceModelVariables = baseFunction.UsedFunctions
		If r Is Nothing Then
			Throw New CalmetoReportException("When trying to get the look ahead, could not find the used functions for " & baseFunction.Name, baseFunction)
		End If
		referencingFn = r.ItemByName(formulaTemplate(i), False)
		If referencingFn Is Nothing Then
			Throw New InvalidOperationException("Can't look ahead in this item: " & baseFunction.Name & ". Could not find " & formulaTemplate(i) & vbCrLf & " The formula is " & String.Join(" ", formulaTemplate))
		End If
		' A constant has a single value, so looking across periods is rejected.
		If referencingFn.IsConstant Then
			Throw New CalmetoReportException("Getting past or future values for '" & referencingFn.Name & "' does not make sense because it is a constant.", baseFunction)
		End If
		' The step comes from another cell, so the width is built with OFFSET; T adds " - 1" (or "
		' + 1" backward) so the current column is counted, and the other end is the variable's
		' cell shifted by the column offset.
		If steppingBackVariable Then
			If backwards Then
				tStr.Append("OFFSET(" &
				referencingFn.GetWhereInExcel(subscriptElementsLHS, False, mainAxis).GetAddress(True, False, ReferenceStyle.A1, True, Nothing)).Append(",0,")

				tStr.Append(" ").Append(stepBackDescriptor.GetWhereInExcel(
				subscriptElementsLHS, False, mainAxis) _
				.GetAddress(True, stepBackDescriptor.IsConstant, ReferenceStyle.A1, True, Nothing))
				If columnOffset = 0 Then
					tStr.Append(" - 1")
				End If
				tStr.Append("):")
				tStr.Append(referencingFn.GetWhereInExcel(subscriptElementsLHS, False, mainAxis).Offset(0, columnOffset).GetAddress(True, False, ReferenceStyle.A1, True, Nothing))
			Else
				tStr.Append("OFFSET(")
				tStr.Append(referencingFn.GetWhereInExcel(subscriptElementsLHS, False, mainAxis).GetAddress(True, False, ReferenceStyle.A1, True, Nothing))
				tStr.Append(",0,")

				tStr.Append(" -")
				tStr.Append(stepBackDescriptor.GetWhereInExcel(
				subscriptElementsLHS, False, mainAxis) _
				.GetAddress(True, stepBackDescriptor.IsConstant, ReferenceStyle.A1, True, Nothing))
				If columnOffset = 0 Then
					tStr.Append(" + 1")
				End If
				tStr.Append("):")
				tStr.Append(referencingFn.GetWhereInExcel(subscriptElementsLHS, False, mainAxis).Offset(0, -columnOffset).GetAddress(True, False, ReferenceStyle.A1, True, Nothing))
			End If
		ElseIf steppingBackNumber = 0 Then 'this occurs if the stepBackDescriptor is nothing, not a variable, but a number like {LATER COLUMN(TNOW,1,...} or {EARLIER COLUMN(THOW,-1,...}
			If backwards Then
				' Forward span to the row's end: starting at column 10 with 12 periods and offset
				' 0 gives columns 10 to 21; with offset 1 it gives columns 11 to 21.
				Dim rangeToUse As SpreadsheetGear.IRange = referencingFn.GetWhereInExcel(subscriptElementsLHS, True).Offset(0, columnOffset)
				If rangeToUse Is Nothing Then
					Throw New InvalidOperationException("Can't find " & referencingFn.Name & " in the model")
				End If

				tStr.Append(rangeToUse.GetAddress(True, False, ReferenceStyle.A1, False, Nothing))
				tStr.Append(":")

				tStr.Append(rangeToUse.Offset(0, _numberOfPeriods(mainAxis) - columnOffset - 1).GetAddress(True, True, ReferenceStyle.A1, True, Nothing))
			Else
				' Backward span from the column left of the variable (absolute column) to its cell
				' shifted back by the offset (relative column).
				tStr.Append(
					referencingFn.GetWhereInExcel(subscriptElementsLHS, False, mainAxis).Offset(0, -1).GetAddress(anchorRows, True, ReferenceStyle.A1, True, Nothing))
				tStr.Append(":")

				tStr.Append(referencingFn.GetWhereInExcel(subscriptElementsLHS, False, mainAxis).Offset(0, -1 * columnOffset).GetAddress(anchorRows, False, ReferenceStyle.A1, False, Nothing))
			End If

		Else
			Dim indexOfFirst As Integer
			Dim indexOfSecond As Integer
			' Fixed width: LATER with T3 covers relative columns 0 to 2, F3 covers 1 to 3, and
			' EARLIER with T3 covers -2 to 0.
			If steppingBackNumber < 0 Then
				indexOfSecond = -1 * columnOffset
				indexOfFirst = steppingBackNumber + 1 - columnOffset
			Else
				indexOfFirst = columnOffset
				indexOfSecond = steppingBackNumber - 1 + columnOffset
			End If

			Dim result As SpreadsheetGear.IRange = referencingFn.GetWhereInExcel(subscriptElementsLHS, False, mainAxis)
			If result Is Nothing Then
				Throw New InvalidOperationException("Can't find " & referencingFn.Name & " in the model when looking ahead or back a fixed number")
			End If
			' A range reaching left of the first sheet column cannot be addressed, so OFFSET is
			' used for that case.
			If result.Column + indexOfFirst >= 0 Then
				tStr.Append(result.Cells(0, indexOfFirst, 0, indexOfSecond).GetAddress(True, False, ReferenceStyle.A1, True, Nothing))

			Else
				tStr.Append("OFFSET(")
				tStr.Append(result.GetAddress(True, False, ReferenceStyle.A1, True, Nothing))
				tStr.Append(",0,")
				tStr.Append(indexOfFirst.ToString())
				tStr.Append("):")
				tStr.Append(result.Offset(0, -columnOffset).GetAddress(True, False, ReferenceStyle.A1, True, Nothing))
			End If

		End If
		' Steps past the two tokens after the variable name, leaving i just past the function.
		i += 2
		Return tStr.ToString
	End Function


	''' <summary>
	''' SELECT: INDEX over the named precedent's rows, picked by the position from the dimension
	''' argument. The argument is turned into a cell reference, or kept as written text when that
	''' conversion throws InvalidOperationException. Constants are read from the constants column
	''' with an absolute column, others from the first time column with a relative one.
	''' </summary>
	Private Shared Function selectSubscriptIndexFunction(
  baseVariable As ISourceModelVariable, formulaTemplate As String(), location As Integer, subscriptElementsLhs As MMElements,
  returnClosing As Boolean, destCell As SpreadsheetGear.IRange, destSheetName As String,
  anchorRows As Boolean, columnOffset As Integer, ByRef stepsToSkip As Integer) As String
		Dim foundVariable As ISourceModelVariable = baseVariable.UsedFunctions.Item(New VariableNameAndType(formulaTemplate(location), False, baseVariable.MainAxis))
		Dim dimensionToReturn As String = formulaTemplate(location + 1)
		Dim dimensionIndex As String
		Try
			dimensionIndex = ExcelLocationHelper.ConvertLineItemNameToReference(
			   baseVariable, dimensionToReturn, subscriptElementsLhs, formulaTemplate, location, returnClosing, destCell, destSheetName,
			   anchorRows, columnOffset)
		Catch ex As InvalidOperationException
			dimensionIndex = dimensionToReturn
		End Try
		Dim rightColumn As Integer
		Dim anchorColumn As Boolean
		If foundVariable.IsConstant Then
			rightColumn = _inputConstantsColumn
			anchorColumn = True
		Else
			rightColumn = _firstTimeColumn
			anchorColumn = False
		End If
		Return "INDEX( " & referenceVariableColumn(foundVariable, rightColumn, anchorColumn, destCell) & ", " & dimensionIndex & " )"
	End Function

#Region "Lookup function"

	''' <summary>
	''' LOOKUP: finds the precedent among local clones first and non-local precedents second. The
	''' next tokens are the value to match and the dimension to look up. The table form is used when
	''' both variables are on a table sheet, or when table ingredients are not shown in a block and
	''' the precedent is on a table sheet.
	''' </summary>
	Private Shared Function lookupFunction(baseVariable As ISourceModelVariable, formulaTemplate As String(), location As Integer, subscriptElementsLHS As MMElements,
											  returnClosing As Boolean, destCell As SpreadsheetGear.IRange, destSheetName As String,
											  anchorRows As Boolean, columnOffset As Integer, axis As TimeAxis) As String
		Dim tKey As New VariableNameAndType(formulaTemplate(location), False, baseVariable.MainAxis)
		Dim tLocals As SourceModelVariables = baseVariable.UsedFunctionsLocal
		Dim precedent As ISourceModelVariable
		If tLocals IsNot Nothing AndAlso tLocals.ContainsKey(tKey) Then
			precedent = baseVariable.UsedFunctionsLocal.Item(tKey)
		Else
			precedent = baseVariable.UsedFunctionsNotLocal.Item(tKey)
		End If
		Dim whatToMatch As String = formulaTemplate(location + 1)
		Dim dimToLookUp As MMDimension = precedent.Dimensions.Item(formulaTemplate(location + 2))
		Dim numericDimension As Boolean = TypeOf dimToLookUp Is MMDimensionNumeric
		Dim tLookupStr As String
		' AndAlso binds tighter than OrElse, so this reads as (both on table sheet) or (option set
		' and precedent on table sheet).
		If (baseVariable.IsOnTableSheet AndAlso precedent.IsOnTableSheet) OrElse
											ModelMakerOptions.Instance.DontShowTableIngredientsInABlock AndAlso precedent.IsOnTableSheet Then
			tLookupStr = lookupFunctionOfTable(baseVariable, subscriptElementsLHS, returnClosing,
				destCell, destSheetName,
				anchorRows, columnOffset, axis, precedent, whatToMatch, dimToLookUp, numericDimension)
		Else
			tLookupStr = lookupFunctionNotOfTable(baseVariable, subscriptElementsLHS, returnClosing,
				destCell, destSheetName, anchorRows, columnOffset, axis, precedent,
												 whatToMatch, numericDimension)
		End If
		Return tLookupStr
	End Function

	''' <summary>
	''' Chooses the table layout: the across dimensions come from the base variable's group for
	''' local clones or when ingredients are not shown in a block, otherwise from the precedent's
	''' group. Zero or more than two dimensions are errors; otherwise the looked-up dimension's
	''' place, across or down, picks the builder.
	''' </summary>
	Private Shared Function lookupFunctionOfTable(baseVariable As ISourceModelVariable, subscriptElementsLHS As MMElements, returnClosing As Boolean,
		   destCell As SpreadsheetGear.IRange, destSheetName As String, anchorRows As Boolean,
		   columnOffset As Integer, axis As TimeAxis, precedent As ISourceModelVariable,
		   whatToMatchColumn As String, dimensionToLookUp As MMDimension, numericDimension As Boolean) As String
		Dim tDimsAcrossList As MMDimensions
		If precedent.IsLocalClone OrElse ModelMakerOptions.Instance.DontShowTableIngredientsInABlock Then
			tDimsAcrossList = baseVariable.Group.DimensionsAcross
		Else
			tDimsAcrossList = precedent.Group.DimensionsAcross
		End If
		Select Case precedent.DimensionCount
			Case 0
				Throw New CalmetoTableException(baseVariable, "You can't do a lookup on " & precedent.Name & " because it doesn't vary over any array.")
			Case 1
				If tDimsAcrossList.Contains(dimensionToLookUp) Then
					Return lookUpFunctionOfTableAcrossOneDimension(baseVariable, subscriptElementsLHS, returnClosing,
						destCell, destSheetName, anchorRows, columnOffset, axis, precedent, whatToMatchColumn, dimensionToLookUp, numericDimension)
				Else
					Return lookUpFunctionOfTableDownOneDimension(baseVariable, subscriptElementsLHS, returnClosing,
						destCell, destSheetName, anchorRows, columnOffset, axis, precedent, whatToMatchColumn, dimensionToLookUp, numericDimension)
				End If
			Case 2
				If tDimsAcrossList.Contains(dimensionToLookUp) Then
					Return lookUpFunctionOfTableAcross(baseVariable, subscriptElementsLHS, returnClosing,
						destCell, destSheetName, anchorRows, columnOffset, axis, precedent, whatToMatchColumn, dimensionToLookUp, numericDimension)
				Else
					Return lookUpFunctionOfTableDown(baseVariable, subscriptElementsLHS, returnClosing,
						destCell, destSheetName, anchorRows, columnOffset, axis, precedent, whatToMatchColumn, dimensionToLookUp, numericDimension)
				End If
			Case Else
				Throw New CalmetoTableException(baseVariable, "Sorry you cannot yet do a lookup on a table with more than two arrays, such as :" &
											precedent.Name)
		End Select
	End Function


	''' <summary>
	''' One-dimensional table read down the rows. A value between $ signs is a literal, quoted
	''' unless the dimension is numeric; anything else becomes a reference wrapped as a match
	''' pattern. The value is matched against the header row for constants, or the dimensions column
	''' otherwise, and INDEX reads the matching position from the table.
	''' </summary>
	Private Shared Function lookUpFunctionOfTableDownOneDimension(baseVariable As ISourceModelVariable, subscriptElementsLHS As MMElements,
				returnClosing As Boolean,
				destCell As SpreadsheetGear.IRange, destSheetName As String, anchorRows As Boolean,
				columnOffset As Integer, axis As TimeAxis, precedent As ISourceModelVariable,
				whatToMatch As String, dimensionToLookUp As MMDimension, numericDimension As Boolean) As String
		Dim indexStr As String
		Dim matchWhatStr As String
		' The base variable's first dimension other than the looked-up one, or Nothing when it has
		' no other.
		Dim whereToLookUp As MMDimension = baseVariable.Dimensions.Where(Function(x) x.Name <> dimensionToLookUp.Name).FirstOrDefault
		If whatToMatch.StartsWith("$") AndAlso whatToMatch.EndsWith("$") Then
			matchWhatStr = whatToMatch.Trim("$"c)
			If Not numericDimension Then
				matchWhatStr = """" & matchWhatStr & """"
			End If
		Else
			'convert to something like "MATCH( charge, ENERGY, 0)"
			matchWhatStr = tryToGetReference(baseVariable, whatToMatch, subscriptElementsLHS, {"{", whatToMatch, "}"},
							 2, returnClosing, destCell, destSheetName, anchorRows, columnOffset, axis)

			matchWhatStr = getMatchDimensionsWithBracketsCommas(matchWhatStr, New MMDimensions, Nothing,
																	Not precedent.IsOnTableSheet)
		End If
		If precedent.IsConstant Then
			'e.g. Take the capacity factor incl costs of the coal input sheet. {Lookup:Coal generation, {TNow}, ENERGY}
			matchWhatStr = "MATCH( " & matchWhatStr & " , " & refDimAcross(precedent, destCell, dimensionToLookUp) & ", 0)"
		Else
			'e.g. {LOOKUP:CAPEX, {TNOW}, ASSET CLASS}
			matchWhatStr = "MATCH( " & matchWhatStr & " , " & referenceVariableColumn(precedent, _dimensionsColumn, True, destCell) & ", 0)"
		End If
		If precedent.HasDimensions AndAlso precedent.Dimensions.Contains(whereToLookUp) Then
			'if the precedent HAS the dimension in which we need to look, we can use the INDEX function
			indexStr = "INDEX( " & getAddressOfEntireTable(precedent, whereToLookUp, destCell) & ","
			indexStr = indexStr & matchWhatStr & " ,0 )"
		ElseIf ModelMakerOptions.Instance.DontShowTableIngredientsInABlock Then
			indexStr = "INDEX( " & getAddressOfEntireTable(precedent, precedent.Dimensions.First(), destCell) & ",1, " & matchWhatStr & " )"
		Else
			indexStr = "INDEX( " & getAddressOfEntireTable(precedent, precedent.Dimensions.First(), destCell) & ","
			indexStr = indexStr & matchWhatStr & " ,0 )"
		End If
		Return indexStr
	End Function

	''' <summary>
	''' One-dimensional table across: matches the value along the header row and returns
	''' INDEX(table, 1, position).
	''' </summary>
	Private Shared Function lookUpFunctionOfTableAcrossOneDimension(baseVariable As ISourceModelVariable, subscriptElementsLHS As MMElements,
				returnClosing As Boolean,
				destCell As SpreadsheetGear.IRange, destSheetName As String, anchorRows As Boolean,
				columnOffset As Integer, axis As TimeAxis, precedent As ISourceModelVariable,
				whatToMatch As String, dimensionToLookUp As MMDimension, numericDimension As Boolean) As String
		Dim matchedToString As String
		If whatToMatch.StartsWith("$") AndAlso whatToMatch.EndsWith("$") Then
			'we have a constant so no need to look further
			matchedToString = whatToMatch.Trim("$"c)
			If Not numericDimension Then
				matchedToString = """" & matchedToString & """"
			End If
		Else
			'converts to something like: {LOOKUP:Electricity generation,{TNOW! GENERATION}, CHARGE}
			' say, if ELECTRICITY GENERATION is an IntermediateVariable > COALINPUTSHEET
			matchedToString = tryToGetReference(baseVariable, whatToMatch, subscriptElementsLHS, {"{", whatToMatch, "}"},
							 2, returnClosing, destCell, destSheetName, anchorRows, columnOffset, axis)
		End If
		matchedToString = "MATCH( " & matchedToString & ", " & refDimAcross(precedent, destCell, dimensionToLookUp) & ", 0)"
		Return "INDEX( " & getAddressOfEntireTable(precedent, dimensionToLookUp, destCell) & ",1, " & matchedToString & ")"
	End Function

	''' <summary>
	''' INTERSECT: INDEX into a two-way table, using the precedent's first across dimension as the
	''' header. The down value is matched by wildcard in the dimensions column and the across value
	''' in the header row. A value between $ signs is taken literally; the precedent must be found
	''' or an error is raised.
	''' </summary>
	Private Shared Function intersectOfTable(baseVariable As ISourceModelVariable, ByVal destCell As SpreadsheetGear.IRange,
  ByVal destSheetName As String, ByVal anchorRows As Boolean, ByVal columnOffset As Integer, ByVal axis As TimeAxis,
  whatToMatchDown As String, whatToMatchAcross As String, precedentName As String) As String

		Dim tKey As New VariableNameAndType(precedentName, False, baseVariable.MainAxis)
		Dim tLocals As SourceModelVariables = baseVariable.UsedFunctionsLocal
		Dim precedent As ISourceModelVariable
		If tLocals IsNot Nothing AndAlso tLocals.ContainsKey(tKey) Then
			precedent = baseVariable.UsedFunctionsLocal.Item(tKey)
		Else
			precedent = baseVariable.UsedFunctionsNotLocal.Item(tKey)
		End If
		If precedent Is Nothing Then
			Throw New InvalidOperationException("Could not find " & precedentName & " in the precedents of " & baseVariable.Name)
		End If
		Dim tDimHeading As MMDimension = precedent.Group.DimensionsAcross.FirstOrDefault()
		Dim tAcross As String
		Dim tDown As String
		If whatToMatchDown.StartsWith("$") AndAlso whatToMatchDown.EndsWith("$") Then
			tDown = whatToMatchDown.Trim("$"c)
		Else
			' The reference is spliced into a string literal, so with A1 the MATCH below reads
			' MATCH( "*(" & A1 & ")*" , column, 0); a literal $X$ gives "*(X)*".
			tDown = """ & " & tryToGetReference(baseVariable, whatToMatchDown, Nothing, {"{", whatToMatchDown, "}"},
							 2, False, destCell, destSheetName, anchorRows, columnOffset, axis) & " & """
		End If
		If whatToMatchAcross.StartsWith("$") AndAlso whatToMatchAcross.EndsWith("$") Then
			tAcross = whatToMatchAcross.Trim("$"c)
		Else
			tAcross = tryToGetReference(baseVariable, whatToMatchAcross, Nothing, {"{", whatToMatchAcross, "}"},
											   2, False, destCell, destSheetName, anchorRows, columnOffset, axis)
		End If
		tAcross = "MATCH( " & tAcross & ", " & refDimAcross(precedent, destCell, tDimHeading) & ", 0)"
		tDown = "MATCH( ""*(" & tDown & ")*"" , " & referenceVariableColumn(precedent, _dimensionsColumn, True, destCell) & ", 0)"
		Return "INDEX( " & getAddressOfEntireTable(precedent, tDimHeading, destCell) & "," & tDown & " , " & tAcross & ")"
	End Function

	''' <summary>
	''' Two-dimensional table where the looked-up dimension runs down. The row comes from matching
	''' the value pattern in the dimensions column; the column comes from matching the current
	''' elements' text against the header for the other dimension.
	''' </summary>
	Private Shared Function lookUpFunctionOfTableDown(baseVariable As ISourceModelVariable, subscriptElementsLHS As MMElements,
		  returnClosing As Boolean,
		  destCell As SpreadsheetGear.IRange, destSheetName As String, anchorRows As Boolean,
		  columnOffset As Integer, axis As TimeAxis, precedent As ISourceModelVariable,
		  whatToMatch As String, dimensionToLookUp As MMDimension, numericDimension As Boolean) As String
		'converts to something like "INDEX( table, MATCH(charge,whatever), MATCH ...)"
		Dim down As String 'say, COAL in {LOOKUP:Electricity generation,{TNOW! GENERATION}, CHARGE}
		Dim matchedAcross As String 'say, CHARGE in {LOOKUP:Electricity generation,{TNOW! GENERATION}, CHARGE}
		Dim whereToLookUp As MMDimension = baseVariable.Dimensions.Where(Function(x) x.Name <> dimensionToLookUp.Name).FirstOrDefault
		If whatToMatch.StartsWith("$") AndAlso whatToMatch.EndsWith("$") Then
			matchedAcross = whatToMatch.Trim("$"c)
			If Not numericDimension Then
				matchedAcross = """" & matchedAcross & """"
			End If
		Else
			matchedAcross = tryToGetReference(baseVariable, whatToMatch, subscriptElementsLHS, {"{", whatToMatch, "}"},
							 2, returnClosing, destCell, destSheetName, anchorRows, columnOffset, axis)
			matchedAcross = getMatchDimensionsWithBracketsCommas(matchedAcross, New MMDimensions, Nothing,
			Not precedent.IsOnTableSheet)
		End If

		' The current elements' text goes into MATCH as written, with no quotes added.
		down = "MATCH( " & subscriptElementsLHS.ToString() & ", " & refDimAcross(precedent, destCell, whereToLookUp) & ", 0)"
		matchedAcross = "MATCH( " & matchedAcross & " , " & referenceVariableColumn(precedent, _dimensionsColumn, True, destCell) & ", 0)"

		Return "INDEX( " & getAddressOfEntireTable(precedent, whereToLookUp, destCell) & "," & matchedAcross & " , " & down & ")"


	End Function

	''' <summary>
	''' Two-dimensional table where the looked-up dimension runs across. The row is found by the
	''' current element's name in the dimensions column, and the column by the matched value in the
	''' header row.
	''' </summary>
	Private Shared Function lookUpFunctionOfTableAcross(baseVariable As ISourceModelVariable, subscriptElementsLHS As MMElements,
				returnClosing As Boolean,
				destCell As SpreadsheetGear.IRange, destSheetName As String, anchorRows As Boolean,
				columnOffset As Integer, axis As TimeAxis, precedent As ISourceModelVariable,
				whatToMatch As String, dimensionToLookUp As MMDimension, numericDimension As Boolean) As String

		Dim matchedToString As String
		Dim down As String
		If whatToMatch.StartsWith("$") AndAlso whatToMatch.EndsWith("$") Then
			'we have a constant so no need to look further
			matchedToString = whatToMatch.Trim("$"c)
			If Not numericDimension Then
				matchedToString = """" & matchedToString & """"
			End If
		Else
			'converts to something like: {LOOKUP:Electricity generation, CHARGE, {TNOW! GENERATION}}
			' say, if ELECTRICITY GENERATION is an IntermediateVariable > COALINPUTSHEET
			matchedToString = tryToGetReference(baseVariable, whatToMatch, subscriptElementsLHS, {"{", whatToMatch, "}"},
							 2, returnClosing, destCell, destSheetName, anchorRows, columnOffset, axis)
		End If

		down = ""
		' With an empty match string only the subscript's name remains: element COAL gives the
		' pattern "*(COAL)*" for a precedent off a table sheet, or COAL in plain quotes otherwise.
		down = "MATCH( " & getMatchDimensionsWithBracketsCommas(down, New MMDimensions(subscriptElementsLHS.First.Parent), subscriptElementsLHS,
			Not precedent.IsOnTableSheet) &
			", " & referenceVariableColumn(precedent, _dimensionsColumn, True, destCell) & ", 0)"
		matchedToString = "MATCH( " & matchedToString & ", " & refDimAcross(precedent, destCell, dimensionToLookUp) & ", 0)"
		Return "INDEX( " & getAddressOfEntireTable(precedent, dimensionToLookUp, destCell) & "," & down & " , " & matchedToString & ")"
	End Function

	''' <summary>
	''' The header row is the precedent's table heading if it has one, else the row above its first
	''' cell. The range runs from relative column 0 to the dimension's element count, absolute in
	''' both directions.
	''' </summary>
	Private Shared Function refDimAcross(precedent As ISourceModelVariable, destCell As SpreadsheetGear.IRange, dimensionToLookUp As MMDimension) As String

		Dim tAddress As String
		Dim tLookupRow As SpreadsheetGear.IRange
		If precedent.TableHeadingRange Is Nothing Then
			tLookupRow = precedent.GetWhereInExcel(Nothing, False).Offset(-1, 0)
		Else
			tLookupRow = precedent.TableHeadingRange
		End If
		tAddress = ExcelLocationHelper.WorkbookLevelAddress(
			tLookupRow(0, 0, 0, dimensionToLookUp.Elements.Count),
			destCell, True, True)
		Return tAddress
	End Function

	''' <summary>
	''' The table block starts at the precedent's first cell and ends at relative row LastRowInExcel
	''' - Row + 1 and relative column element count: a first row 10, last row 14 and 3 elements give
	''' relative rows 0 to 5 and columns 0 to 3.
	''' </summary>
	Private Shared Function getAddressOfEntireTable(precedent As ISourceModelVariable, dimAcross As MMDimension, destCell As SpreadsheetGear.IRange) As String
		If precedent Is Nothing Then Throw New ArgumentNullException("precedent")
		If dimAcross Is Nothing Then Throw New ArgumentNullException("dimAcross")
		If destCell Is Nothing Then Throw New ArgumentNullException("destCell")

		Dim firstCell As SpreadsheetGear.IRange
		firstCell = precedent.GetWhereInExcel(Nothing, False)
		Return (ExcelLocationHelper.WorkbookLevelAddress(firstCell(0, 0, precedent.LastRowInExcel() - firstCell.Row + 1, dimAcross.Elements.Count),
													destCell, True, True))
	End Function

	''' <summary>
	''' Lookup into a dimensioned block on an ordinary sheet: INDEX over the value column, picked by
	''' MATCH of a pattern in the dimensions column. whatToMatch is ByRef, so the caller's variable
	''' ends up holding the built pattern.
	''' </summary>
	Private Shared Function lookupFunctionNotOfTable(baseVariable As ISourceModelVariable, subscriptElementsLHS As MMElements,
												  returnClosing As Boolean, destCell As SpreadsheetGear.IRange, destSheetName As String,
												  anchorRows As Boolean, columnOffset As Integer, axis As TimeAxis, precedent As ISourceModelVariable,
												  ByRef whatToMatch As String, numericDimension As Boolean) As String
		Dim rightColumn As Integer
		Dim anchorColumn As Boolean

		If whatToMatch.StartsWith("$") AndAlso whatToMatch.EndsWith("$") Then
			'we have a constant so no need to look further
			If Not _dimensionsColumnSeparate Then
				whatToMatch = getMatchDimensionsWithBracketsCommas(whatToMatch, precedent.Dimensions, subscriptElementsLHS, True)
			End If
		Else

			'converts to something like: INDEX( table, MATCH(charge,MATCH(PEOPLE,{TNOW! PEOPLE},0), MATCH("""" & whatToMatch & "*"""
			whatToMatch = tryToGetReference(baseVariable, whatToMatch, subscriptElementsLHS, {"{", whatToMatch, "}"},
							 2, returnClosing, destCell, destSheetName, anchorRows, columnOffset, axis)
			If _dimensionsColumnSeparate Then
				'if dimensions are specified in a separate column, we pick things like "" onpeak*" charge ...
				If Not numericDimension Then whatToMatch = """*"" & " & whatToMatch & " & ""*"""
			Else
				'if the dimension AND the item name are in the same column, we pick things like "" Xeon - ram" such that matching X does NOT pick out "Pentium - rams)
				whatToMatch = getMatchDimensionsWithBracketsCommas(whatToMatch, precedent.Dimensions, subscriptElementsLHS, Not precedent.IsOnTableSheet)
			End If
		End If
		If precedent.IsConstant Then
			'e.g. Take the capacity factor incl costs of the coal input sheet. {Lookup:Coal generation, {TNow}, ENERGY}
			rightColumn = _inputConstantsColumn
			anchorColumn = True
		Else
			'e.g. {LOOKUP:CAPEX, {TNOW}, ASSET CLASS}
			rightColumn = _firstTimeColumn
			anchorColumn = False
		End If
		Return "INDEX( " & referenceVariableColumn(precedent, rightColumn, anchorColumn, destCell) & _
				",MATCH(" & whatToMatch & ", " & referenceVariableColumn(precedent, _dimensionsColumn, True, destCell) & ",0 ))"
	End Function


	''' <summary>
	''' Turns a name into a reference by passing it a three-token template with its index set to 2.
	''' A NullReferenceException becomes a readable message when the formula uses LOOKUP; any other
	''' failure is rethrown unchanged.
	''' </summary>
	Private Shared Function tryToGetReference(baseVariable As ISourceModelVariable, whatToMatch As String, subscriptElementsLHS As MMElements,
											  dummyTemplate As String(), ByRef i As Integer, returnClosing As Boolean, destCell As SpreadsheetGear.IRange,
											  destSheetName As String, anchorRows As Boolean, columnOffset As Integer, axis As TimeAxis) As String
		Try
			Return ExcelLocationHelper.ConvertLineItemNameToReference(baseVariable, whatToMatch,
																subscriptElementsLHS, dummyTemplate, i, returnClosing,
																	  destCell, destSheetName, anchorRows, columnOffset)
		Catch ex As NullReferenceException
			If baseVariable.SourceFormula.Contains("LOOKUP") Then
				Throw New CalmetoReportException("The calculation '" & baseVariable.Name & "' could not be evaluated. Most likely, this is due to an invalid LOOKUP formula. Please check the arrays used for the function and all precedents, and try again")
			Else
				Throw
			End If
		End Try
	End Function

	''' <summary>
	''' Builds the text MATCH compares with names in the dimensions column. A literal $X$ or an
	''' empty string is used bare; a reference is spliced as " &amp; ref &amp; ". Without subscripts
	''' the value alone is used; otherwise each dimension in turn gives its subscript element's name
	''' or the value, joined by commas. With dimensions REGION and FUEL, element NORTH and reference
	''' C4 the result is "*(NORTH," &amp; C4 &amp; ")*".
	''' </summary>
	Private Shared Function getMatchDimensionsWithBracketsCommas(whatToMatch As String, dimensions As MMDimensions,
												   subscriptElementsLHS As MMElements, includeBrackets As Boolean) As String
		Dim addQuotes As Boolean
		If String.IsNullOrEmpty(whatToMatch) Then
		ElseIf whatToMatch.StartsWith("$") AndAlso whatToMatch.EndsWith("$") Then
		Else
			addQuotes = True
		End If
		Dim matchCell As String
		If addQuotes = False Then
			matchCell = whatToMatch.Trim("$"c)
		Else
			matchCell = whatToMatch
		End If
		Dim tString As New StringBuilder
		If subscriptElementsLHS Is Nothing OrElse
	   subscriptElementsLHS.Count = 0 Then 'e.g. Lookup:Product priority,{Lookup:Products,LEAD PRODUCT,PRODUCT},PRODUCTS
			If addQuotes Then
				tString.Append(""""c)
				tString.Append(" & ")
			End If
			tString.Append(matchCell)
			If addQuotes Then
				tString.Append(" & ")
				tString.Append(""""c)
			End If
		Else
			For i = 0 To dimensions.Count - 1
				'if match cell has the subscript, use it
				Dim currentDim As MMDimension = dimensions(i)
				Dim tMatchSet As IEnumerable(Of MMElement) = subscriptElementsLHS.
					Where(Function(x) x.Parent.Equals(currentDim))
				If tMatchSet.Any Then
					tString.Append(tMatchSet.First.Name)
				Else
					If addQuotes Then
						tString.Append(""""c)
						tString.Append(" & ")
					End If
					tString.Append(matchCell)
					If addQuotes Then
						tString.Append(" & ")
						tString.Append(""""c)
					End If
				End If
				If i < dimensions.Count - 1 Then
					tString.Append(",")
				End If
			Next
		End If
		' The "*(...)*" form only matches the names inside brackets, so a search for X does not
		' also hit a longer name that contains X.
		If includeBrackets Then
			Return """*(" & tString.ToString & ")*"""
		Else
			Return """" & tString.ToString & """"
		End If
	End Function

#End Region


#Region "Terminal value functions"

	''' <summary>
	''' Collects the full row of each "{" name after the current token until the token just passed
	''' is ")", then consolidates them into one address. templateIndex is ByRef, so the caller
	''' resumes one past that ")". Nothing found is reported through telemetry and an empty list is
	''' still consolidated.
	''' </summary>
	Private Shared Function terminalValueFn(
										ByVal formulaTemplate As String(), ByRef templateIndex As Integer,
										ByVal baseFunction As ISourceModelVariable,
										periodNumberVariable As ISourceModelVariable,
										ByVal subscriptElementsLHS As MMElements, destSheetName As String) As String
		'in excel has not yet been populated, so we rely on the existing subscript range
		Dim tList As New List(Of RangeWithAnchoring)

		Do
			templateIndex += 1
			If templateIndex < formulaTemplate.Length AndAlso formulaTemplate(templateIndex) = "{" Then
				tList.Add(New RangeWithAnchoring(
						  allValuesOneLineItem(formulaTemplate(templateIndex + 1), baseFunction, periodNumberVariable,
												subscriptElementsLHS), destSheetName, False, True))
			End If
		Loop While templateIndex < formulaTemplate.Length AndAlso formulaTemplate(templateIndex - 1) <> ")"
		If Not tList.Any Then
			Telemetry.SubmitIssue("Could not find the terminal value item " & formulaTemplate.ToString, Nothing)
		End If
		Return ExcelLocationHelper.ConsolidateListOfRangesAndGetAddress(tList, destSheetName)
	End Function

	''' <summary>
	''' Finds the named item among used functions, then as the period-number variable, then among
	''' non-local precedents, and throws if still missing. Rows are anchored for an input with the
	''' same name on another axis, or when the two are in different groups, but not for a local
	''' clone.
	''' </summary>
	Private Shared Function allValuesOneLineItem(ByVal itemToFindName As String, ByVal baseFunction As ISourceModelVariable,
												periodNumberVariable As ISourceModelVariable, ByVal subscriptElementsLHS As MMElements) As SpreadsheetGear.IRange
		Dim itemToFind = baseFunction.UsedFunctions.ItemByName(itemToFindName, False)
		If itemToFind Is Nothing Then
			'we need to check if it's the report creating period, because the variable var REPORT CREATE PERIOD is not assigned as part of usedfns
			If itemToFindName = periodNumberVariable.Name Then
				itemToFind = periodNumberVariable
			Else
				itemToFind = baseFunction.UsedFunctionsNotLocal.ItemByName(itemToFindName, False)
				If itemToFind Is Nothing Then
					Telemetry.SubmitIssue("Can't find " & itemToFindName & " when trying to get the terminal value fn for " & baseFunction.Name, Nothing)
					Throw New CalmetoReportException("Can't find " & itemToFindName)
				End If
			End If
		End If
		Dim anchorRows As Boolean
		If itemToFind.IsLocalClone Then
			anchorRows = False 'no need to anchor a local clone, because it's on the same timeLine as its clone.
		ElseIf itemToFind.IsInput AndAlso baseFunction.Name = itemToFind.Name AndAlso
		   baseFunction.MainAxis <> itemToFind.MainAxis Then
			'here, we need to decide whether to anchor the address - we anchor when we have a consolidation function based on a precedent with a different time axis.                'e.g. =SUM(OUTSIDE WORLD:COAL PRICE FOR SECONDARY AXIS). We also decide not to anchor when the CF is over the same time axis (but anchor in differing group check just below)
			anchorRows = True
		Else
			anchorRows = Not baseFunction.Group.Equals(itemToFind.Group)
		End If
		Return referenceEntireRowAsRange(itemToFind, subscriptElementsLHS, anchorRows)
	End Function


#End Region


#Region "External references"

	''' <summary>
	''' Carries the variable without arrays so the SELECT handler can name it in its message.
	''' </summary>
	Private Class NoArraysException
		Inherits Exception

		Friend Sub New(var As ISourceModelVariable)
			OffendingVar = var
		End Sub

		Friend Property OffendingVar As ISourceModelVariable
	End Class

	''' <summary>
	''' A one-column range over all of the variable's rows, on the variable's own sheet, addressed
	''' from the cell that uses it with rows absolute and the column absolute only when asked. A
	''' variable without dimensions, or a corkscrew, is refused.
	''' </summary>
	Private Shared Function referenceVariableColumn(fn As ISourceModelVariable, colToRef As Integer, colRefAbsolute As Boolean, cellUsedIn As SpreadsheetGear.IRange) As String
		If Not fn.HasDimensions Then
			Throw New NoArraysException(fn)
		End If
		If fn.IsCorkscrew Then
			'can't refer to the individual columns across the flows of a corkscrews
			Throw New NotImplementedException("Cannot refer to the corkscrew " & fn.Name)
		End If
		Dim tFirstIndex As Integer = fn.FirstRowInExcel
		Dim tLastIndex As Integer = fn.LastRowInExcel
		Dim destSheet As SpreadsheetGear.IWorksheet = fn.GetWhereInExcel(Nothing, False).Worksheet
		Dim strCol As String = GetColumnLetter(colToRef)
		' Row indices get 1 added for A1 text: rows 9 to 11 in column 5 give E10:E12.
		Return ExcelLocationHelper.WorkbookLevelAddress(
			destSheet.Cells.Range(strCol & CStr(tFirstIndex + 1) & ":" & strCol & CStr(tLastIndex + 1)),
			cellUsedIn, True, colRefAbsolute)
	End Function

	''' <summary>
	''' One-based column number to letters: 1 is A, 26 is Z, 27 is AA, 52 is AZ and 53 is BA. A
	''' remainder of 0 means Z, and the quotient before it is computed from pIndex - 1 so that Z
	''' does not carry.
	''' </summary>
	Public Shared Function GetColumnLetter(ByVal pIndex As Integer) As String
		Dim tStr As String
		Dim iDiv As Integer = pIndex Mod 26
		Dim pcol As Integer = (pIndex - 1) \ 26
		If iDiv = 0 Then
			tStr = "Z"
		Else
			tStr = Chr(64 + iDiv)
		End If
		If pcol > 0 Then
			Return GetColumnLetter(pcol) & tStr
		Else
			Return tStr
		End If
	End Function

	''' <summary>
	''' A constant is one cell. A balance uses its closing cell and any other variable its main
	''' cell, widened to the axis's period count: 12 periods give a 12-cell row. Missing cells or
	''' period counts are sent to telemetry before throwing.
	''' </summary>
	Private Shared Function referenceEntireRowAsRange(ByVal fn As ISourceModelVariable, subscriptsSelected As MMElements, externalRef As Boolean) As SpreadsheetGear.IRange
		'if we are supposed to get the item on the primary axis, the one on the secondary
		'will always be returned. if we want to get the balance of something else, the balance of something on the secondary is returned
		Dim resultRange As SpreadsheetGear.IRange
		Dim axis As TimeAxis = fn.MainAxis
		Dim headingCell As SpreadsheetGear.IRange
		If fn.IsConstant Then
			headingCell = fn.GetWhereInExcel(subscriptsSelected, False, axis)
			If headingCell Is Nothing Then
				Dim formulaException As New CalmetoFormulaException(fn, "Could not find the constant " & fn.Name & " on its main axis in the model")
				Telemetry.SubmitException(formulaException, Nothing)
				Throw formulaException
			End If
			resultRange = headingCell
		Else
			If fn.IsBalance Then
				headingCell = fn.GetWhereClosingInExcel(subscriptsSelected, False, axis)
			Else
				headingCell = fn.GetWhereInExcel(subscriptsSelected, False, axis)
			End If
			If headingCell Is Nothing Then
				Dim ex As New CalmetoFormulaException(fn, "Could not find " & fn.Name & " in the model")
				Telemetry.SubmitException(ex, Nothing)
				Throw ex
			End If
			If _numberOfPeriods Is Nothing Then
				Telemetry.SubmitIssue("Couldn't find the number of periods", Nothing)
				Throw New CalmetoReportException
			End If
			resultRange = headingCell(0, 0, 0, _numberOfPeriods(axis) - 1)
		End If
		Return resultRange
	End Function

	''' <summary>
	''' Scans forward from startPoint to the next "{" (checking at least one token on); the token
	''' after it names the precedent whose last cell to the right is returned as an absolute
	''' address.
	''' </summary>
	Private Shared Function finalValue(baseFn As ISourceModelVariable, formulaTemplate As String(),
										startPoint As Integer, subscriptsSelected As MMElements, axis As TimeAxis) As String
		Dim tArrayStart As Integer = startPoint
		Do
			tArrayStart += 1
		Loop While formulaTemplate(tArrayStart) <> "{"
		Return baseFn.UsedFunctions.ItemByName(formulaTemplate(tArrayStart + 1), False).GetWhereInExcel(subscriptsSelected, True,
			axis).EndRight.GetAddress(True, True, ReferenceStyle.A1, False, Nothing)
	End Function

#End Region

	''' <summary>
	''' Formula for a calculation shown on a report. The variable's local precedents are replaced
	''' with the report-line version of each non-local precedent, so names resolve to report cells.
	''' The formula is then built on the primary axis with no anchoring or named ranges.
	''' </summary>
	Friend Shared Function PopulateReportFormula(calculatedVariable As ISourceModelVariable, functionTree As SourceModelVariables,
						 firstFormulaCell As SpreadsheetGear.IRange, elems As MMElements) As String
		calculatedVariable.UsedFunctionsLocal = New SourceModelVariables
		For Each tPrec As KeyValuePair(Of VariableNameAndType, ISourceModelVariable) In calculatedVariable.UsedFunctionsNotLocal
			Dim tPrecInReport As KeyValuePair(Of VariableNameAndType, ISourceModelVariable) = getReportLineEquiv(functionTree, tPrec, calculatedVariable.ReportCalculatedOn)
			If tPrecInReport.Key Is Nothing Then
				Throw New System.InvalidOperationException("Cannot find the report line equivalent of " & tPrec.Key.VariableName)
			End If
			calculatedVariable.UsedFunctionsLocal.Add(tPrecInReport.Key, tPrecInReport.Value)
		Next
		Dim tFormula As String = PopulateFormula(calculatedVariable, elems,
									  firstFormulaCell, firstFormulaCell.Worksheet,
									   False, False, _FASTSpacingInFormula, TimeAxis.Primary, False, ReportCreator.getPeriodNumber(functionTree))

		Dim tText As String
		' With spacing on, a result without "=" that starts with a space gets "=", and any other
		' result without "=" gets "= ": " A1 + B1" becomes "= A1 + B1".
		If _FASTSpacingInFormula Then
			If tFormula.StartsWith("= ") Then
				tText = tFormula
			ElseIf tFormula.StartsWith("=") Then
				tText = "= " & tFormula.Substring(2)
			ElseIf tFormula.StartsWith(" ") Then
				tText = "=" & tFormula
			Else
				tText = "= " & tFormula
			End If
		Else
			tText = tFormula
		End If
		Return tText
	End Function

	''' <summary>
	''' Keeps the precedent's key and pairs it with a report variable made from the precedent for
	''' the given report.
	''' </summary>
	Private Shared Function getReportLineEquiv(functionTree As SourceModelVariables, tPrec As KeyValuePair(Of VariableNameAndType, ISourceModelVariable),
											   destReport As IReport) As KeyValuePair(Of VariableNameAndType, ISourceModelVariable)
		Return New KeyValuePair(Of VariableNameAndType, ISourceModelVariable)(
										tPrec.Key, tPrec.Value.MakeReportVariableFromMe(destReport))
	End Function
End Class
