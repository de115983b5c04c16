' Applies the template workbook's named cell styles, plus FAST number formats and fills, to ranges
' in generated SpreadsheetGear workbooks, and works out the text number format for each named
' format and model part. Constructing an instance with the template workbook fills the shared
' style fields and the "Header n" heading list and creates the scratch sheet that format tests
' use; the shared methods that read those fields depend on that having happened first. A format is
' resolved in priority order: a global override set through ModifyStandardNumberFormat, then the
' FAST constants while FASTFormatOverride is on, then the template style's own format. The Apply
' methods set a style by name from the range's own workbook and, in FAST mode, add fills and
' formats on top, reporting formatting failures to Telemetry instead of throwing. Adding or
' removing an override raises NumberFormatsUpdated.
Imports ModelMaker.Utility
Imports SpreadsheetGear

Public Class StyleApplier

	''' <summary>
	''' All twelve of these names must resolve in the template for the constructor to set StylesOK,
	''' and applyStyle looks the same names up again in each target range's own workbook.
	''' </summary>
	Private Const _inputStyleName As String = "InputStyle"
	Private Const _inputCurrencyStyleName As String = "InputCurrency"
	Private Const _inputPercentageStyleName As String = "Input%"
	Private Const _inputDateStyleName As String = "InputDate"
	Private Const _calculationStyleName As String = "Calcs"
	Private Const _calculationCurrencyStyleName As String = "CalcsCurrency"
	Private Const _calculationPercentageStyleName As String = "Calcs%"
	Private Const _calculationDateStyleName As String = "CalcsDate"
	Private Const _resultStyleName As String = "Result"
	Private Const _resultCurrencyStyleName As String = "ResultCurrency"
	Private Const _resultPercentageStyleName As String = "Result%"
	Private Const _resultDateStyleName As String = "ResultDate"
	''' <summary>
	''' True only when all twelve lookups in the latest construction succeeded.
	''' </summary>
	Private Shared _StylesOK As Boolean
	''' <summary>
	''' Cell A1 of this sheet is overwritten by every IsValidNumberFormat call.
	''' </summary>
	Private Shared testSheet As IWorksheet

	''' <summary>
	''' Public and shared, so changing it affects every later format resolution and Apply call, not
	''' just ranges formatted afterwards by one caller.
	''' </summary>
	Public Shared FASTFormatOverride As Boolean


	Private Shared _inputStyle, _inputCurrencyStyle, _inputPercentStyle, _inputDateStyle As IStyle
	Private Shared _calcStyle, _calcCurrencyStyle, _calcPercentStyle, _calcDateStyle As IStyle
	Private Shared _resultStyle, _resultCurrencyStyle, _resultPercentStyle, _resultDateStyle As IStyle
	Private Shared _headingStyles As List(Of IStyle)

	''' <summary>
	''' Each FAST format has four sections, positive;negative;zero;text, with zero shown as a dash
	''' and text padded by spaces; under FASTNormal 1234 shows as "1,234" with a trailing space the
	''' width of ")", so it lines up with -1234 shown as "(1,234)".
	''' </summary>
	Private Const FASTDateLongFormat As String = "dd mmm yyyy_);(###0);""-  "";"" ""@"" """
	Private Const FASTDateShortFormat As String = "dd mmm yy_);(###0);""-  "";"" ""@"" """
	Private Const FASTYearFormat As String = "###0_);(###0);""-  "";"" ""@"" """
	Private Const FASTNormal As String = "#,##0_);(#,##0);""-  "";"" ""@"" """
	Private Const FASTPercent As String = "0.00%_);-0.00%_);""-  "";"" ""@"" """
	Private Const FASTFactor As String = "#,##0.0000_);(#,##0.0000);""-  "";"" ""@"" """

	Private Shared ReadOnly FASTInputColour As SpreadsheetGear.Color = SpreadsheetGear.Color.FromArgb(255, 255, 153)
	Private Shared ReadOnly FASTCalcColour As SpreadsheetGear.Color = SpreadsheetGear.Color.FromArgb(255, 255, 255)
	Private Shared ReadOnly FASTPlaceholderColour As SpreadsheetGear.Color = Colors.Yellow
	Friend Shared ReadOnly BalanceTopBorderColour As SpreadsheetGear.Color = SpreadsheetGear.Color.FromArgb(128, 128, 128)
	Friend Shared ReadOnly BalanceBottomBorderColour As SpreadsheetGear.Color = SpreadsheetGear.Color.FromArgb(128, 128, 128)

	Private Shared ReadOnly modelConstantsColour As SpreadsheetGear.Color = SpreadsheetGear.Color.FromArgb(217, 217, 217)


	Public Shared ReadOnly Property StylesOK As Boolean
		Get
			Return _StylesOK
		End Get
	End Property

	''' <summary>
	''' A per-named-format replacement shared by every range and model part; an entry here takes
	''' precedence over both the FAST constants and the template styles.
	''' </summary>
	Private Shared _modifiedNumberFormats As Dictionary(Of NamedNumberFormat, String) = New Dictionary(Of NamedNumberFormat, String)


	''' <summary>
	''' Confirm whether or not the passed in number format is valid
	''' </summary>
	''' <param name="pFormat"></param>
	''' <returns></returns>
	Public Shared Function IsValidNamedNumberFormat(pFormat As String) As Boolean
		' The starting value is overwritten by TryParse; this TryParse overload is case-sensitive,
		' so "Percent" passes but "percent" fails.
		Dim namedFormat As NamedNumberFormat = NamedNumberFormat.General
		' IsDefined is needed because TryParse also succeeds for integer text that names no member.
		Return [Enum].TryParse(pFormat, namedFormat) AndAlso [Enum].IsDefined(GetType(NamedNumberFormat), namedFormat)
	End Function


	''' <summary>
	''' Confirm whether this is a valid excel number format
	''' </summary>
	''' <param name="pFormat"></param>
	''' <returns></returns>
	Public Shared Function IsValidNumberFormat(pFormat As String) As Boolean
		Try
			' The format counts as valid only if the cell reports back exactly the same text.
			' Before any construction testSheet is Nothing, so the resulting exception is caught
			' and False is returned.
			testSheet.Cells(0, 0).NumberFormat = pFormat
			Return testSheet.Cells(0, 0).NumberFormat = pFormat
		Catch ex As Exception
			Return False
		End Try
	End Function

	Shared Sub New()
		' Runs once, before the first use of the class, so later changes to the option reach this
		' class only by setting the field directly.
		FASTFormatOverride = ModelMakerOptions.ApplyFASTNumberFormatsAndColours
	End Sub

	''' <summary>
	''' Notify the styles system of the template book
	''' </summary>
	''' <param name="TemplateBook"></param>
	''' <remarks></remarks>
	Public Sub New(TemplateBook As IWorkbook)
		If TemplateBook Is Nothing Then Throw New ArgumentNullException("TemplateBook")
		' Each construction adds a scratch workbook to the template's workbook set and closes the
		' previous one. testSheet is shared, so the latest construction wins.
		If testSheet IsNot Nothing Then testSheet.Workbook.Close()
		testSheet = TemplateBook.WorkbookSet.Workbooks.Add.Worksheets(0)

		Try
			' If a lookup throws, the fields not yet reached keep whatever an earlier construction
			' left in them, and StylesOK becomes False.
			_inputStyle = TemplateBook.Styles.Item(_inputStyleName)
			_inputCurrencyStyle = TemplateBook.Styles.Item(_inputCurrencyStyleName)
			_inputPercentStyle = TemplateBook.Styles.Item(_inputPercentageStyleName)
			_inputDateStyle = TemplateBook.Styles.Item(_inputDateStyleName)
			_calcStyle = TemplateBook.Styles.Item(_calculationStyleName)
			_calcCurrencyStyle = TemplateBook.Styles.Item(_calculationCurrencyStyleName)
			_calcPercentStyle = TemplateBook.Styles.Item(_calculationPercentageStyleName)
			_calcDateStyle = TemplateBook.Styles.Item(_calculationDateStyleName)
			_resultStyle = TemplateBook.Styles.Item(_resultStyleName)
			_resultCurrencyStyle = TemplateBook.Styles.Item(_resultCurrencyStyleName)
			_resultPercentStyle = TemplateBook.Styles.Item(_resultPercentageStyleName)
			_resultDateStyle = TemplateBook.Styles.Item(_resultDateStyleName)
			_StylesOK = True
		Catch ex As Exception
			_StylesOK = False
		End Try

		' Heading styles are loaded even when the named-style lookups failed.
		_headingStyles = getHeadingStyles(TemplateBook)

	End Sub

	Public Shared Sub ApplyHeadingStyleIfExists(rangeToApply As IRange, headingLevel As Integer)
		' The level is 1-based: with "Header 1" to "Header 3" loaded, level 3 uses index 2, while
		' level 4, 0 or a negative level leaves the range unchanged. The list must already have
		' been built by a construction.
		If headingLevel > 0 AndAlso _headingStyles.Count >= headingLevel Then
			rangeToApply.Style = _headingStyles(headingLevel - 1)
		End If
	End Sub

	''' <summary>
	''' Reads "Header 1", "Header 2" and so on, stopping at the first name that returns Nothing or
	''' throws; with "Header 2" absent, "Header 3" is never read.
	''' </summary>
	Private Function getHeadingStyles(templateBook As IWorkbook) As List(Of IStyle)
		Dim headers As New List(Of IStyle)
		Dim headingLevel = 1
		Dim headingFormat As IStyle

		Do
			Try
				headingFormat = Nothing
				headingFormat = templateBook.Styles.Item("Header " & headingLevel.ToString)
				If headingFormat Is Nothing Then Return headers
				headers.Add(headingFormat)
			Catch ex As Exception
				Return headers
			End Try
			headingLevel += 1
		Loop While headingFormat IsNot Nothing
		Return headers
	End Function


	''' <summary>
	''' Modify the default number format supplied for this named format
	''' </summary>
	''' <param name="pFormat"></param>
	''' <param name="pNewFormat"></param>
	Public Shared Sub ModifyStandardNumberFormat(pFormat As NamedNumberFormat, pNewFormat As String)
		' Clearing any earlier entry first keeps Add from throwing on a duplicate key, and passing
		' False ensures the event is raised only once.
		ResetStandardNumberFormat(pFormat, False)
		_modifiedNumberFormats.Add(pFormat, pNewFormat)
		RaiseEvent NumberFormatsUpdated()
	End Sub

	''' <summary>
	''' Restore a named format to the standard one
	''' </summary>
	''' <param name="pFormat"></param>
	Public Shared Sub ResetStandardNumberFormat(pFormat As NamedNumberFormat, Optional pRaiseChangeEvent As Boolean = True)
		' Resetting a format that was never modified still raises the event when asked to.
		If _modifiedNumberFormats.ContainsKey(pFormat) Then
			_modifiedNumberFormats.Remove(pFormat)
		End If
		If pRaiseChangeEvent Then
			RaiseEvent NumberFormatsUpdated()
		End If
	End Sub

	''' <summary>
	''' The number format for this named format
	''' </summary>
	''' <param name="pFormatName">The format to ge t - for input, the input format etc</param>
	''' <returns></returns>
	Public Shared Function StandardExcelFormatForNamedNumberFormat(pFormatName As String) As String
		Dim pFormat As NamedNumberFormat
		' Returns "" for text that names no member, and setRangeNumberFormat relies on that to
		' treat the text as a literal Excel format, so "Percent" gives the calculation percent
		' format while "0.0%" gives "".
		If [Enum].TryParse(pFormatName, pFormat) AndAlso [Enum].IsDefined(GetType(NamedNumberFormat), pFormat) Then
			Return StandardExcelFormatForNamedNumberFormat(pFormat)
		Else
			Return ""
		End If
	End Function


	''' <summary>
	''' The number format for this named format
	''' </summary>
	''' <param name="pFormat">The format to ge t - for input, the input format etc</param>
	''' <returns></returns>
	Public Shared Function StandardExcelFormatForNamedNumberFormat(pFormat As NamedNumberFormat) As String
		' Uses the calculation variant whenever no model part is given.
		Return StandardExcelFormatForNamedNumberFormat(pFormat, ModelPart.Calculation)
	End Function

	''' <summary>
	''' The number format for this variable type
	''' </summary>
	''' <param name="pFormat">The format to ge t - for input, the input format etc</param>
	''' <returns></returns>
	Public Shared Function StandardExcelFormatForNamedNumberFormat(pFormat As NamedNumberFormat, varType As ModelPart) As String
		' An override is returned for every model part alike, even in FAST mode.
		If _modifiedNumberFormats.ContainsKey(pFormat) Then
			Return _modifiedNumberFormats(pFormat)
		Else
			Select Case pFormat
				Case NamedNumberFormat.Date
					Return longDateFormat(varType)
				' Factor always uses FASTFactor, whatever the model part or FAST flag.
				Case NamedNumberFormat.Factor
					Return FASTFactor
				Case NamedNumberFormat.Percent
					Return percentFormat(varType)
				Case NamedNumberFormat.Currency
					Return currencyFormat(varType)
				' Custom, DefaultFormat and General all resolve to the general format of the model
				' part.
				Case NamedNumberFormat.Custom
					Return generalFormat(varType)
				Case NamedNumberFormat.DefaultFormat
					Return generalFormat(varType)
				Case NamedNumberFormat.General
					Return generalFormat(varType)
				Case Else
					Throw New InvalidOperationException("Unknown number format type: " & pFormat)
			End Select
		End If

	End Function

	''' <summary>
	''' Raised after each ModifyStandardNumberFormat and after each ResetStandardNumberFormat not
	''' told to stay silent.
	''' </summary>
	Public Shared Event NumberFormatsUpdated()


	Private Shared Function currencyFormat(varType As ModelPart) As String
		' In FAST mode currency uses the plain FASTNormal number format, which has no currency
		' symbol. Otherwise it reads the template style loaded by the constructor.
		If FASTFormatOverride Then Return FASTNormal
		Select Case varType
			Case ModelPart.Input
				Return _inputCurrencyStyle.NumberFormat
			Case ModelPart.Calculation
				Return _calcCurrencyStyle.NumberFormat
			Case ModelPart.Result
				Return _resultCurrencyStyle.NumberFormat
			Case Else
				Throw New InvalidOperationException("Unknown model part type: " & varType)
		End Select
	End Function

	Friend Shared Sub copyRangeLeft(range As IRange)
		copyRangeLeft(range, False, False)
	End Sub

	''' <summary>
	''' Copies the range into the columns to its left on the same row, either back to column 0 or
	''' back to the column that EndLeft reaches. For example, a range at column 5 with toColumnA
	''' fills columns 0 to 4 through Cells(0, -5, 0, -1). Nothing happens when the range already
	''' sits at or left of the end column.
	''' </summary>
	Friend Shared Sub copyRangeLeft(range As IRange, toColumnA As Boolean, formatOnly As Boolean)
		If range Is Nothing Then Exit Sub
		Dim endCol, startCol As Integer
		If toColumnA Then
			endCol = 0
		Else
			Try
				endCol = range.EndLeft.Column
			Catch ex As Exception
				'if the left end is invalid, do nothing
				Exit Sub
			End Try
		End If
		startCol = range.Column
		If startCol > endCol Then
			If formatOnly Then
				' The paste flags copy formats only, leaving values and formulas in the target
				' cells as they were.
				range.Copy(range.Cells(0, (endCol - startCol), 0, -1), PasteType.Formats, PasteOperation.None, False, False)
			Else
				range.Copy(range.Cells(0, (endCol - startCol), 0, -1))
			End If
		End If
	End Sub

	Friend Shared Sub copyRangeLeft(range As IRange, colsToCopyLeft As Integer)
		If range Is Nothing Then Exit Sub
		' With 3, the target is Cells(0, -3, 0, -1), the three columns just left of the range.
		range.Copy(range.Cells(0, -colsToCopyLeft, 0, -1))
	End Sub

	Private Shared Sub ApplyCounterflow(range As IRange)
		ApplyCounterflow(range, True)
	End Sub

	Private Shared Sub ApplyCounterflow(range As IRange, entireRow As Boolean)
		' By default the whole row of each given range is filled, not only the variable's cells.
		If entireRow Then range = range.EntireRow
		range.Interior.Color = FASTColors.DefaultCounterflowColour
	End Sub

	Friend Shared Sub ApplyModelConstantsFormat(range As IRange)
		' Locking only takes effect while the worksheet is protected.
		range.Interior.Color = modelConstantsColour
		range.Locked = True
	End Sub

	Friend Shared Sub ApplyCounterflow(pVar As ISourceModelVariable)
		' A dimensioned variable is coloured at the location of each element combination in turn,
		' and each call colours the entire row of that location.
		If pVar.HasDimensions Then
			For Each combination As MMElements In pVar.ElementCombinations(Nothing)
				ApplyCounterflow(pVar.GetWhereInExcel(combination, False))
			Next
		Else
			ApplyCounterflow(pVar.GetWhereInExcel(Nothing, False))
		End If
	End Sub

	Private Shared Function percentFormat(varType As ModelPart) As String
		' Same precedence as currencyFormat, with FASTPercent as the FAST choice.
		If FASTFormatOverride Then Return FASTPercent
		Select Case varType
			Case ModelPart.Input
				Return _inputPercentStyle.NumberFormat
			Case ModelPart.Calculation
				Return _calcPercentStyle.NumberFormat
			Case ModelPart.Result
				Return _resultPercentStyle.NumberFormat
			Case Else
				Throw New InvalidOperationException("Unknown model part type: " & varType)
		End Select
	End Function

	Private Shared Function generalFormat(varType As ModelPart) As String
		' Same precedence as currencyFormat, with FASTNormal as the FAST choice.
		If FASTFormatOverride Then Return FASTNormal
		Select Case varType
			Case ModelPart.Input
				Return _inputStyle.NumberFormat
			Case ModelPart.Calculation
				Return _calcStyle.NumberFormat
			Case ModelPart.Result
				Return _resultStyle.NumberFormat
			Case Else
				Throw New InvalidOperationException("Unknown model part type: " & varType)
		End Select
	End Function

	Private Shared Function longDateFormat(varType As ModelPart) As String
		' Resolution uses the long date format, whereas applyFASTDate defaults to the short one,
		' so the two routes can give different date formats.
		If FASTFormatOverride Then Return FASTDateLongFormat
		Select Case varType
			Case ModelPart.Input
				Return _inputDateStyle.NumberFormat
			Case ModelPart.Calculation
				Return _calcDateStyle.NumberFormat
			Case ModelPart.Result
				Return _resultDateStyle.NumberFormat
			Case Else
				Throw New InvalidOperationException("Unknown model part type: " & varType)
		End Select
	End Function

	Friend Shared Sub OverrideNumberFormatIfNeeded(rangeToFormat As IRange, inputDetails As ISourceModelVariable)
		If rangeToFormat Is Nothing Then Throw New ArgumentNullException(NameOf(rangeToFormat))
		If inputDetails Is Nothing Then Throw New ArgumentNullException(NameOf(inputDetails))

		' An explicit override on the variable wins. With none, the range is changed only when the
		' variable's standard format has a global override; otherwise the style's format is left
		' in place.
		If inputDetails.NumberFormatOverride = "" Then
			If _modifiedNumberFormats.ContainsKey(inputDetails.StandardNumberFormatToApply) Then
				setRangeNumberFormat(rangeToFormat, _modifiedNumberFormats(inputDetails.StandardNumberFormatToApply))
			End If
		Else
			setRangeNumberFormat(rangeToFormat, inputDetails.NumberFormatOverride)
		End If
	End Sub

	Private Shared Sub setRangeNumberFormat(rangeToFormat As IRange, numberFormatOverride As String)
		' The text is first tried as a named format; only when that gives "" is it used literally,
		' so "Date" becomes the resolved date format while a raw format string passes through as
		' it is.
		Dim formatTotry = StandardExcelFormatForNamedNumberFormat(numberFormatOverride)
		If formatTotry = "" Then formatTotry = numberFormatOverride
		' Every failure is reported and swallowed, so the range keeps its previous number format
		' and the caller carries on.
		Try
			rangeToFormat.NumberFormat = formatTotry
		Catch ex As IndexOutOfRangeException
			Telemetry.SubmitIssue("'" & numberFormatOverride & "' is not a valid number format", Nothing)
			reportIndexOutOfRangeException(ex)
		Catch ex As ArgumentException
			Telemetry.SubmitIssue("'" & numberFormatOverride & "' is not a valid number format", Nothing)
		Catch ex As Exception
			Telemetry.SubmitException(ex, Nothing)
		End Try
	End Sub

	Private Shared Sub reportIndexOutOfRangeException(ex1 As IndexOutOfRangeException)
		Try
			' Sends the current culture's separators and NumberFormat object with the issue; a
			' failure while reporting is itself submitted instead of thrown.
			Telemetry.SubmitIssue("The culture number format separator is " & Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator, Nothing)
			Telemetry.SubmitIssue("The culture number format decimal separator is " & Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator, Nothing)
			Telemetry.SubmitIssue("The cultuer number format object is supplied", Globalization.CultureInfo.CurrentCulture.NumberFormat)
		Catch ex2 As Exception
			Telemetry.SubmitException(ex2, Nothing)
		End Try
	End Sub

	Public Shared Function IsCurrencyUnit(possibleCurrencyUnit As String) As Boolean
		' Nothing also compares equal to "" in VB, so it returns False too. Only the first
		' character is checked, so "£m" counts if '£' is in GCurrencySymbols.
		If possibleCurrencyUnit = "" Then Return False
		If GlobalConstants.GCurrencySymbols.Contains(CChar(Left(possibleCurrencyUnit, 1))) Then Return True
		Return False
	End Function

	Public Shared Sub ApplyCalcCurrencyStyle(ByVal rngToApply As IRange)
		If rngToApply Is Nothing Then Throw New ArgumentNullException(NameOf(rngToApply))

		' The style is looked up in the range's own workbook; in FAST mode the fill is then
		' cleared, but the number format stays the style's.
		applyStyle(rngToApply, _calculationCurrencyStyleName)
		If FASTFormatOverride Then applyFASTCalc(rngToApply)
	End Sub

	Public Shared Sub ApplyCalcStyle(ByVal rngToApply As IRange)
		If rngToApply Is Nothing Then Throw New ArgumentNullException(NameOf(rngToApply))

		applyStyle(rngToApply, _calculationStyleName)
		If FASTFormatOverride Then applyFASTCalc(rngToApply)
	End Sub


	Friend Shared Sub ApplyReportFormat(firstFormulaCell As IRange, inputNameColumn As Integer, reportFormatName As String, reportLineName As String)
		' The name cell is on the same row in column inputNameColumn - 1. With the formula at
		' column 10 and inputNameColumn 4, it is column 3; the style then covers columns 3 to 10,
		' and borders are cleared on columns 3 to 9, one short of the formula cell.
		Dim reportLineNameCell As IRange = firstFormulaCell.Offset(0, inputNameColumn - 1 - firstFormulaCell.Column)
		applyStyle(reportLineNameCell.Cells(0, 0, 0, firstFormulaCell.Column - reportLineNameCell.Column), reportFormatName)
		removeBorders(reportLineNameCell.Cells(0, 0, 0, firstFormulaCell.Column - inputNameColumn))
	End Sub


	''' <summary>
	''' Clears all eight border positions, including the inside and diagonal lines.
	''' </summary>
	Private Shared Sub removeBorders(range As IRange)
		With range
			.Borders.Item(BordersIndex.EdgeLeft).LineStyle = LineStyle.None
			.Borders.Item(BordersIndex.EdgeTop).LineStyle = LineStyle.None
			.Borders.Item(BordersIndex.EdgeRight).LineStyle = LineStyle.None
			.Borders.Item(BordersIndex.EdgeBottom).LineStyle = LineStyle.None
			.Borders.Item(BordersIndex.InsideVertical).LineStyle = LineStyle.None
			.Borders.Item(BordersIndex.InsideHorizontal).LineStyle = LineStyle.None
			.Borders.Item(BordersIndex.DiagonalUp).LineStyle = LineStyle.None
			.Borders.Item(BordersIndex.DiagonalDown).LineStyle = LineStyle.None
		End With
	End Sub

	''' <summary>
	''' Unlike most Apply methods, the year format is applied whether or not FAST mode is on.
	''' </summary>
	Friend Shared Sub applyInputCounterStyle(rangeToFormat As IRange)
		applyStyle(rangeToFormat, _inputStyleName)
		applyFASTYear(rangeToFormat)
	End Sub

	Public Shared Sub ApplyCalcPercentStyle(rngToApply As IRange)
		If rngToApply Is Nothing Then Throw New ArgumentNullException(NameOf(rngToApply))

		applyStyle(rngToApply, _calculationPercentageStyleName)
		' Percent styles in FAST mode get the fill step first and then FASTPercent over the
		' style's number format.
		If FASTFormatOverride Then
			applyFASTCalc(rngToApply)
			applyFASTPercent(rngToApply)
		End If
	End Sub

	Public Shared Sub ApplyInputStyle(rngToApply As IRange)
		If rngToApply Is Nothing Then Throw New ArgumentNullException(NameOf(rngToApply))

		applyStyle(rngToApply, _inputStyleName)
		If FASTFormatOverride Then applyFASTInput(rngToApply)
	End Sub


	Public Shared Sub ApplyInputPercentStyle(rngToApply As IRange)
		If rngToApply Is Nothing Then Throw New ArgumentNullException(NameOf(rngToApply))

		applyStyle(rngToApply, _inputPercentageStyleName)
		If FASTFormatOverride Then
			applyFASTInput(rngToApply)
			applyFASTPercent(rngToApply)
		End If
	End Sub

	Public Shared Sub ApplyResultStyle(rngToApply As IRange)
		If rngToApply Is Nothing Then Throw New ArgumentNullException(NameOf(rngToApply))

		' Result styles get no FAST fill step, so their fill comes only from the workbook style.
		applyStyle(rngToApply, _resultStyleName)

	End Sub

	Public Shared Sub ApplyResultPercentStyle(rngToApply As IRange)
		If rngToApply Is Nothing Then Throw New ArgumentNullException(NameOf(rngToApply))

		applyStyle(rngToApply, _resultPercentageStyleName)
		If FASTFormatOverride Then applyFASTPercent(rngToApply)
	End Sub

	Public Shared Sub ApplyResultCurrencyStyle(rngToApply As IRange)
		If rngToApply Is Nothing Then Throw New ArgumentNullException(NameOf(rngToApply))

		applyStyle(rngToApply, _resultCurrencyStyleName)

	End Sub

	Friend Shared Sub applyInputDateStyle(rangeToFormat As IRange)
		applyStyle(rangeToFormat, _inputDateStyleName)
		If FASTFormatOverride Then
			applyFASTInput(rangeToFormat)
			' Dates in FAST mode use the short FAST date format, not the long one that format
			' resolution returns.
			applyFASTDate(rangeToFormat)
		End If
	End Sub

	Friend Shared Sub ApplyCalcCounterStyle(rangeToFormat As IRange)
		applyStyle(rangeToFormat, _calculationStyleName)
		applyFASTYear(rangeToFormat)
	End Sub


	Friend Shared Sub applyCalcDateStyle(rangeToFormat As IRange)
		applyStyle(rangeToFormat, _calculationDateStyleName)
		If FASTFormatOverride Then
			applyFASTDate(rangeToFormat)
		End If
	End Sub

	''' <summary>
	''' Set a given cell to result style
	''' </summary>
	''' <param name="rangeToFormat"></param>
	''' <remarks></remarks>
	Friend Shared Sub ApplyResultDateStyle(rangeToFormat As IRange)
		applyStyle(rangeToFormat, _resultDateStyleName)
		If FASTFormatOverride Then applyFASTDate(rangeToFormat)
	End Sub

	''' <summary>
	''' Apply the named style to a given range
	''' </summary>
	''' <param name="rngToApply">The range to style</param>
	''' <param name="styleName">The style name</param>
	''' <remarks></remarks>
	Private Shared Function applyStyle(rngToApply As IRange, styleName As String) As Boolean
		' Returns False when the name is missing from the range's workbook or the assignment
		' throws; the callers ignore the result and still apply their FAST steps.
		Dim oStyle As IStyle = rngToApply.Worksheet.Workbook.Styles.Item(styleName)
		If oStyle Is Nothing Then Return False

		Try
			rngToApply.Style = oStyle
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

	Private Shared Sub applyFASTNormal(rangeToFormat As IRange)
		setRangeNumberFormat(rangeToFormat, FASTNormal)
	End Sub

	Private Shared Sub applyFASTInput(rangeToFormat As IRange)
		Try
			rangeToFormat.Interior.Color = FASTInputColour
		Catch ex As IndexOutOfRangeException
			Telemetry.SubmitIssue("Index out of range - couldn't set cell to input colour because " & ex.Message, Globalization.CultureInfo.CurrentCulture)
		Catch ex As Exception
			Telemetry.SubmitIssue("Couldn't set a cell to input because " & ex.Message, Nothing)
		End Try

	End Sub

	Private Shared Sub applyFASTCalc(rangeToFormat As IRange)
		Try
			' A transparent interior removes whatever fill the calculation style set.
			rangeToFormat.Interior.Color = Colors.Transparent
		Catch ex As IndexOutOfRangeException
			Telemetry.SubmitIssue("Index out of range - couldn't set cell to transparent because " & ex.Message, Globalization.CultureInfo.CurrentCulture)
			reportIndexOutOfRangeException(ex)
		Catch ex As Exception
			Telemetry.SubmitIssue("Couldn't set a cell to transparent because " & ex.Message, Nothing)
		End Try
	End Sub

	Private Shared Sub applyFASTPercent(rangeToFormat As IRange)
		setRangeNumberFormat(rangeToFormat, FASTPercent)
	End Sub

	Private Shared Sub applyFASTDate(rangeToFormat As IRange)
		applyFASTDate(rangeToFormat, False)
	End Sub

	Private Shared Sub applyFASTDate(rangeToFormat As IRange, longDate As Boolean)
		If longDate Then
			setRangeNumberFormat(rangeToFormat, FASTDateLongFormat)
		Else
			setRangeNumberFormat(rangeToFormat, FASTDateShortFormat)
		End If
	End Sub

	Public Shared Sub ApplyFASTFactor(rangeToFormat As IRange)
		setRangeNumberFormat(rangeToFormat, FASTFactor)
	End Sub

	Public Shared Sub applyFASTYear(rangeToFormat As IRange)
		setRangeNumberFormat(rangeToFormat, FASTYearFormat)
	End Sub

	Friend Shared Sub ApplyPlaceholderStyle(rangeToFormat As IRange)
		Try
			rangeToFormat.Interior.Color = FASTPlaceholderColour
		Catch ex As IndexOutOfRangeException
			Telemetry.SubmitIssue("Index out of range - couldn't set cell to placeholder colour because " & ex.Message, Globalization.CultureInfo.CurrentCulture)
			reportIndexOutOfRangeException(ex)
		Catch ex As Exception
			Telemetry.SubmitIssue("Couldn't set a cell to placeholder because " & ex.Message, Nothing)
		End Try
	End Sub

	Friend Shared Sub ApplyReportHeaderStyle(rangeToFormat As IRange, subHeader As Boolean)
		Try
			rangeToFormat.Font.Bold = True
			rangeToFormat.Font.Underline = UnderlineStyle.None
			If subHeader Then
				' The size is reduced relative to its current value, so 12 becomes 10, and each
				' further call on the same range reduces it by 2 again.
				rangeToFormat.Font.Size -= 2
			End If
		Catch ex As IndexOutOfRangeException
			Telemetry.SubmitIssue("Index out of range - couldn't set cell to report style because " & ex.Message, Globalization.CultureInfo.CurrentCulture)
			reportIndexOutOfRangeException(ex)
		Catch ex As Exception
			Telemetry.SubmitIssue("Couldn't set a cell to report style because " & ex.Message, Nothing)
		End Try
	End Sub

	Private Shared _dimensionlessUnits As New List(Of String)
	''' <summary>
	''' Returns the live list, so callers add to or clear the units directly.
	''' </summary>
	Public Shared ReadOnly Property DimensionlessUnits As List(Of String)
		Get
			Return _dimensionlessUnits
		End Get
	End Property
	''' <summary>
	''' The match is exact and case-sensitive, using the list's default string equality.
	''' </summary>
	Public Shared Function IsDimensionlessUnit(unitText As String) As Boolean
		Return DimensionlessUnits.Contains(unitText)
	End Function

	'from https://stackoverflow.com/questions/1855884/determine-font-color-based-on-background-color
	Friend Shared Function OptimalFontColourGivenFill(fillColour As SpreadsheetGear.Drawing.Color) As SpreadsheetGear.Color
		'base this on Value
		'so scale 0 - 255 to 0 - 1
		Dim redVal As Double = fillColour.R / 255
		Dim greenVal As Double = fillColour.G / 255
		Dim blueVal As Double = fillColour.B / 255

		'then find the brightness
		Dim brightness As Double = 0.2126 * redVal + 0.7152 * greenVal + 0.0722 * blueVal

		' The weights are the Rec. 709 luminance coefficients. Input yellow (255, 255, 153) gives
		' about 0.97 and black text; pure blue (0, 0, 255) gives 0.0722 and white; exactly 0.5
		' gives white.
		If brightness > 0.5 Then Return Colors.Black Else Return Colors.White
	End Function

End Class
