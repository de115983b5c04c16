' Applies styling to generated sheets, with the settings fixed at construction. The Format methods
' pick a StyleApplier style from the variable's named number format, counter flag or units, and
' end with OverrideNumberFormatIfNeeded so a per-variable override wins. They return the range's
' font so callers can adjust it further. Other helpers hide zeros in subscript columns, draw
' hairline borders and shrink spacing rows.
Imports SpreadsheetGear
Friend Class Formatter

    Private _dimensionsInSeparateColumn As Boolean
    Private _inputNameColumn As Integer
    Private _applyFASTNumberFormatsAndColours As Boolean
    Private _spacingRowsHeight As Integer

    Public Sub New(DimensionsInSeparateColumn As Boolean, InputNameColumn As Integer, ApplyFASTNumberFormatsAndColours As Boolean, SpacingRowsHeight As Integer)
        _dimensionsInSeparateColumn = DimensionsInSeparateColumn
        _inputNameColumn = InputNameColumn
        _applyFASTNumberFormatsAndColours = ApplyFASTNumberFormatsAndColours
        _spacingRowsHeight = SpacingRowsHeight 'a standard row height is 14.25
    End Sub

    ''' <summary>
    ''' Sets only the four outer edges of the range, each as a continuous hairline, so no inside
    ''' lines are drawn.
    ''' </summary>
    Public Sub ApplyBorderAllAround(pCell As IRange)
        Me.addBorder(pCell.Borders(BordersIndex.EdgeLeft))
        Me.addBorder(pCell.Borders(BordersIndex.EdgeRight))
        Me.addBorder(pCell.Borders(BordersIndex.EdgeTop))
        Me.addBorder(pCell.Borders(BordersIndex.EdgeBottom))
    End Sub

    Private Sub addBorder(pBorder As IBorder)
        pBorder.LineStyle = LineStyle.Continuous
        pBorder.Weight = BorderWeight.Hairline
    End Sub

    Private Sub FormatSubscriptColumn(sheetToFormat As IWorksheet)
        If Me._dimensionsInSeparateColumn Then
            ' The three-section format shows positive and negative values as whole numbers and
            ' shows zero as empty text. It applies to the whole column at the zero-based index
            ' _inputNameColumn.
            sheetToFormat.Cells(1, Me._inputNameColumn).EntireColumn.NumberFormat = "0;0;"""""
        End If
    End Sub

    Friend Sub FormatSubscriptColumns(pSheets As WorksheetsExtended)
        For Each mySheet As WorksheetExtended In pSheets
            ' Cover sheets and input sheets keep their own column formats.
            If mySheet.Type <> MMSheetType.CoverSheet AndAlso mySheet.Type <> MMSheetType.InputSheet Then
                Me.FormatSubscriptColumn(mySheet)
            End If

        Next
    End Sub


    Public Sub InsertInterblockSpaces()
    End Sub

    ''' <summary>
    ''' The base style comes from the first matching case. The factor style applies only when FAST
    ''' formats are enabled; otherwise a factor falls through to the later checks. A placeholder
    ''' then restyles its whole row. After that, the range is unlocked so it stays editable under
    ''' sheet protection, the override is applied, and the resulting format is copied left.
    ''' </summary>
    Friend Function FormatAsInput(rangeToFormat As IRange, ByVal inputDetails As ISourceModelVariable, labelColumn As Integer) As IFont

        If inputDetails.StandardNumberFormatToApply = NamedNumberFormat.Factor AndAlso _applyFASTNumberFormatsAndColours Then
            StyleApplier.ApplyInputStyle(rangeToFormat)
            StyleApplier.ApplyFASTFactor(rangeToFormat)
        ElseIf inputDetails.StandardNumberFormatToApply = NamedNumberFormat.Percent Then
            StyleApplier.ApplyInputPercentStyle(rangeToFormat)
        ElseIf inputDetails.StandardNumberFormatToApply = NamedNumberFormat.Date Then
            StyleApplier.applyInputDateStyle(rangeToFormat)
        ElseIf inputDetails.IsCounter Then
            StyleApplier.applyInputCounterStyle(rangeToFormat)
        Else
            StyleApplier.ApplyInputStyle(rangeToFormat)
        End If
        If inputDetails.IsPlaceholder AndAlso _applyFASTNumberFormatsAndColours Then
            StyleApplier.ApplyPlaceholderStyle(rangeToFormat.EntireRow)
        End If

        rangeToFormat.Locked = False
        StyleApplier.OverrideNumberFormatIfNeeded(rangeToFormat, inputDetails)
        applyNumberFormatToLeftAsFarAsLabel(rangeToFormat, labelColumn) 'need this for the numbers on the left of indiced inputs, and for the default value to the left of a column input.
        ' The model-constants format is applied after the override, so it is the last style set on
        ' fixed constants.
        If inputDetails.IsConstant AndAlso inputDetails.Group.IsInModelFixedConstantsGroup Then
            StyleApplier.ApplyModelConstantsFormat(rangeToFormat)
        End If
        Return rangeToFormat.Font
    End Function

    ''' <summary>
    ''' Formats as a normal input first, then moves the input fill colour into a new expression-type
    ''' conditional format and sets the base fill to white. The input colour therefore shows only
    ''' through that conditional format.
    ''' </summary>
    Friend Function FormatAsInputSensitivity(rangeToFormat As IRange, inputdetails As ISourceModelVariable, labelColumn As Integer) As SpreadsheetGear.IFont
        FormatAsInput(rangeToFormat, inputdetails, labelColumn)
        Dim originalBackColor = rangeToFormat.Interior.Color
        Dim fc = rangeToFormat.FormatConditions.Add(SpreadsheetGear.FormatConditionType.Expression)
        fc.Interior.Color = originalBackColor
        rangeToFormat.Interior.Color = SpreadsheetGear.Color.FromArgb(255, 255, 255)
        Return rangeToFormat.Font

    End Function

    ''' <summary>
    ''' Styles the variable that the value really belongs to. A local clone is replaced by its
    ''' original, and then an opening-balance pointer by its balance. So a clone of a pointer is
    ''' styled as the balance.
    ''' </summary>
    Friend Function FormatAsCalculation(rangeToFormat As IRange, pVar As ISourceModelVariable) As IFont
        Dim v As ISourceModelVariable
        If pVar.IsLocalClone AndAlso pVar.OriginalVariableOfLocalClone IsNot Nothing Then
            v = pVar.OriginalVariableOfLocalClone
        Else
            v = pVar
        End If
        If v.IsOpeningBalancePointer Then
            v = v.MyBalance
        End If
        If v.StandardNumberFormatToApply = NamedNumberFormat.Factor AndAlso _applyFASTNumberFormatsAndColours Then
            StyleApplier.ApplyCalcStyle(rangeToFormat)
            StyleApplier.ApplyFASTFactor(rangeToFormat)
            StyleApplier.OverrideNumberFormatIfNeeded(rangeToFormat, v)
            Return rangeToFormat.Font
        ElseIf v.StandardNumberFormatToApply = NamedNumberFormat.Currency Then
            StyleApplier.ApplyCalcCurrencyStyle(rangeToFormat)
            StyleApplier.OverrideNumberFormatIfNeeded(rangeToFormat, v)
            Return rangeToFormat.Font
        ElseIf v.StandardNumberFormatToApply = NamedNumberFormat.Percent Then
            StyleApplier.ApplyCalcPercentStyle(rangeToFormat)
            StyleApplier.OverrideNumberFormatIfNeeded(rangeToFormat, v)
            Return rangeToFormat.Font
        ElseIf v.StandardNumberFormatToApply = NamedNumberFormat.Date Then
            StyleApplier.applyCalcDateStyle(rangeToFormat)
            StyleApplier.OverrideNumberFormatIfNeeded(rangeToFormat, v)
            Return rangeToFormat.Font
        ElseIf v.IsCounter Then
            StyleApplier.ApplyCalcCounterStyle(rangeToFormat)
            StyleApplier.OverrideNumberFormatIfNeeded(rangeToFormat, v)
            Return rangeToFormat.Font
        Else

            ' Units of "year" get the counter style plus the FAST year format, so years display as
            ' counters rather than general numbers.
            If v.UnitsSource.ToLower = "year" Then
                StyleApplier.ApplyCalcCounterStyle(rangeToFormat)
                StyleApplier.applyFASTYear(rangeToFormat)
            Else
                StyleApplier.ApplyCalcStyle(rangeToFormat)
            End If
            StyleApplier.OverrideNumberFormatIfNeeded(rangeToFormat, v)

            Return rangeToFormat.Font

        End If

    End Function

 

    ''' <summary>
    ''' The base style is chosen from the number format alone. The year format is then layered on,
    ''' and the override is applied last.
    ''' </summary>
    Friend Function FormatAsResult(rangeToFormat As IRange, resultDetails As ISourceModelVariable) As SpreadsheetGear.IFont
        If resultDetails.StandardNumberFormatToApply = NamedNumberFormat.Currency Then
            StyleApplier.ApplyResultCurrencyStyle(rangeToFormat)
        ElseIf resultDetails.StandardNumberFormatToApply = NamedNumberFormat.Percent Then
            StyleApplier.ApplyResultPercentStyle(rangeToFormat)
        ElseIf resultDetails.StandardNumberFormatToApply = NamedNumberFormat.Date Then
            StyleApplier.ApplyResultDateStyle(rangeToFormat)
        Else
            StyleApplier.ApplyResultStyle(rangeToFormat)
        End If
        If resultDetails.UnitsSource.ToLower = "year" Then
            StyleApplier.applyFASTYear(rangeToFormat)
        End If
        StyleApplier.OverrideNumberFormatIfNeeded(rangeToFormat, resultDetails)
        Return rangeToFormat.Font
    End Function

 

 
    ''' <summary>
    ''' Copies the cell's number format to each cell on its left, down to and including labelColumn.
    ''' For example, a cell in column 8 with labelColumn 5 updates columns 7, 6 and 5. When
    ''' labelColumn is not left of the cell, the loop does nothing.
    ''' </summary>
    Private Shared Sub applyNumberFormatToLeftAsFarAsLabel(lookUpCell As IRange, labelColumn As Integer)
        Dim originalColumn = lookUpCell.Column
        Dim nf = lookUpCell.NumberFormat
        For i = 1 To originalColumn - labelColumn
            lookUpCell.Offset(0, -i).NumberFormat = nf
        Next
    End Sub


    Friend Sub MakeSpacingRowSmall(entireRow As IRange)
        ' Uses the height given at construction, not the sheet's standard height.
        entireRow.RowHeight = _spacingRowsHeight
    End Sub
End Class
