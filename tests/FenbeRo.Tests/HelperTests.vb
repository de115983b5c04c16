' Tests of FenbeRo helper code. Cell-reference parsing and column letters are checked with worked
' values. Text is turned into valid Excel names. Whole periods are counted from months or dates
' for each time step, and blueprint periods are derived. SpreadsheetGear addresses are checked,
' with the non-public RangeWithAnchoring reached by reflection. The equality and hashing of
' groups, dimensions and element lists are tested, along with undo/redo notifications and element
' parsing.
Imports FenbeRo
Imports Xunit

Public Class AddressAndNameHelperTests

    <Fact>
    Public Sub CellReferenceGivesRowColumnAndAnchors()
        ' Lower-case letters are accepted: AB = 1×26 + 2 = 28. The two dollar signs anchor both
        ' column and row.
        Dim ref As New RowAndColFromCellRef("$ab$12")
        Assert.Equal(12, ref.Row)
        Assert.Equal(28, ref.Column)
        Assert.True(ref.AbsoluteColumn)
        Assert.True(ref.AbsoluteRow)
        Assert.False(New RowAndColFromCellRef("$A1").AbsoluteRow)
        ' XFD = 24×676 + 6×26 + 4 = 16384, the last column. A fourth letter is rejected.
        Assert.Equal(16384, RowAndColFromCellRef.convertXLAlphaColReference("XFD"))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() RowAndColFromCellRef.convertXLAlphaColReference("ABCD"))
    End Sub

    <Fact>
    Public Sub ColumnsWithZBeforeTheLastLetterAreCounted()
        ' ZA = 26×26 + 1 = 677, and AZA = 1×676 + 26×26 + 1 = 1353. Z is the 26th letter, with no
        ' wrap to zero.
        Assert.Equal(677, RowAndColFromCellRef.convertXLAlphaColReference("ZA"))
        Assert.Equal(1353, New RowAndColFromCellRef("AZA3").Column)
    End Sub

    <Fact>
    Public Sub APlainColumnNumberBecomesItsLetter()
        ' A digit string becomes its letter (5 is E). Text that is already letters comes back
        ' upper-cased.
        Assert.Equal("E", XLTemplateBook.convertToColumnLetter("5"))
        Assert.Equal("AB", XLTemplateBook.convertToColumnLetter("ab"))
    End Sub

    <Theory>
    <InlineData("a b-c", "a_b_c")>
    <InlineData("1st item", "_1st_item")>
    <InlineData("R1C1", "_R1C1")>
    <InlineData("AB12", "_AB12")>
    <InlineData("tax1", "_tax1")>
    Public Sub TextBecomesAValidExcelName(text As String, expected As String)
        ' Spaces and hyphens become underscores. A leading digit, or text that reads as a cell
        ' reference (R1C1, AB12, TAX1 as column TAX = 13570, row 1), gets a leading underscore.
        Dim name = namedRangeHelper.ConvertStringToNamedRangeEquiv(text, New List(Of String))
        Assert.Equal(expected, name)
        Assert.True(namedRangeHelper.IsValidNamedRangeNameExceptLength(name))
    End Sub

    <Fact>
    Public Sub MonthsAreCountedInWholePeriods()
        ' A quarter is 3 months, so 7 months rounds up to 3 periods. Week has no whole number of
        ' months and throws; MonthYearHybrid is not implemented.
        Assert.Equal(3, TimeIntervalHelper.PeriodFromMonths(7, timeStep.Quarter))
        Assert.Equal(1, TimeIntervalHelper.PeriodFromMonths(12, timeStep.Year))
        Assert.Equal(6, TimeIntervalHelper.MonthsPerPeriodForStep(timeStep.SemiAnnual))
        Assert.Throws(Of InvalidOperationException)(Function() TimeIntervalHelper.PeriodFromMonths(7, timeStep.Week))
        Assert.Throws(Of NotImplementedException)(Function() TimeIntervalHelper.MonthsPerPeriodForStep(timeStep.MonthYearHybrid))
    End Sub

    <Theory>
    <InlineData("Annually", 3, 2)>
    <InlineData("SemiAnnually", 6, 4)>
    Public Sub BlueprintMonthsBecomeYearlyPeriods(stepName As String, primaryPeriods As Integer, operationsPeriods As Integer)
        ' 36 months at 12 a year give 3 primary periods and 24 give 2. At 6 months a half year
        ' they give 6 and 4.
        Dim bp As New ModelBluePrint With {.timeStep = stepName, .Duration = 36, .operationsDuration = 24}
        Assert.Equal(primaryPeriods, bp.NumberOfPrimaryPeriods)
        Assert.Equal(operationsPeriods, bp.NumberOfOperationsPeriods)
    End Sub

    <Fact>
    Public Sub HalfYearsAreCountedWhole()
        ' 9 months count as 1 half year and 15 months as 2, so a part half year is dropped here,
        ' unlike the rounding up in PeriodFromMonths.
        Assert.Equal(1, TimeIntervalHelper.NumberOfPeriods(#1/1/2020#, #9/30/2020#, timeStep.SemiAnnual))
        Assert.Equal(2, TimeIntervalHelper.NumberOfPeriods(#1/1/2020#, #3/31/2021#, timeStep.SemiAnnual))
    End Sub

    <Fact>
    Public Sub DaysAreCountedUpToTheEndDate()
        ' A daily timeline ends one minute before its next period would start.
        Assert.Equal(10, New TimePeriod(#1/1/2024#, timeStep.Day, #1/10/2024 11:59:00 PM#).NumberOfPeriods)
    End Sub

    <Fact>
    Public Sub QuarterIsMoreCompressedThanWeek()
        ' Of two timelines over the same year, the one with the longer step counts as more
        ' compressed.
        Assert.True(New TimePeriod(#1/1/2020#, timeStep.Quarter, #12/31/2020#).IsMoreCompressedThan(New TimePeriod(#1/1/2020#, timeStep.Week, #12/31/2020#)))
    End Sub

    <Fact>
    Public Sub ACopyOfACalendarYearPeriodKeepsItsBasis()
        ' This constructor also takes the period-end basis, which the clone must keep both in
        ' equality and in its description.
        Dim years As New TimePeriod(#1/1/2020#, timeStep.Year, PeriodEndBasis.CalendarYearEnd, #12/31/2022#)
        Assert.Equal(years, years.Clone())
        Assert.Equal(years.Description, years.Clone().Description)
    End Sub

    <Fact>
    Public Sub AddressIsSheetQualifiedOnlyForAnotherSheet()
        ' here is the sheet the address is seen from. An address on it carries no sheet name, and
        ' the two True flags make it $B$3.
        Dim book = WorkbookSetWithCustomFunctions.WorkBookSetFactory(True).Workbooks.Add()
        Dim here = book.Worksheets(0)
        Dim there = book.Worksheets.Add()
        there.Name = "Bob's data"
        Assert.Equal("$B$3", ExcelLocationHelper.WorkbookLevelAddress(here.Cells("B3"), here.Cells("A1"), True, True))
        ' For another sheet, the name is quoted and its apostrophe doubled. Without the flags the
        ' cell stays relative (B3).
        Assert.Equal("'Bob''s data'!B3", ExcelLocationHelper.WorkbookLevelAddress(there.Cells("B3"), here.Cells("A1")))
    End Sub

    <Fact>
    Public Sub AMovedRangeKeepsItsColumnAnchoring()
        ' A range made with no column anchoring is written "$C5:C5"; moved one column left it is "$B5:B5".
        Dim sheet = WorkbookSetWithCustomFunctions.WorkBookSetFactory(True).Workbooks.Add().Worksheets(0)
        ' RangeWithAnchoring and its Offset are not public, so both are reached by reflection from
        ' the assembly that holds ExcelLocationHelper.
        Dim rangeType = GetType(ExcelLocationHelper).Assembly.GetType("FenbeRo.RangeWithAnchoring")
        Dim range = Activator.CreateInstance(rangeType, sheet.Cells("C5"), sheet.Name, False, Nothing)
        ' The offset is 0 rows and −1 columns.
        Dim moved = rangeType.GetMethod("Offset", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(range, {0, -1})
        Assert.Equal("$B5:B5", moved.Address())
    End Sub

End Class

Public Class EngineErrorTests

    <Fact>
    Public Sub MessageIsKeptWithAnInnerException()
        Assert.Equal("engine stopped", New EngineError("engine stopped", New InvalidOperationException()).Message)
    End Sub

End Class

Public Class DimensionsAndElementsTests

    <Fact>
    Public Sub GroupAxisKeysOnItsElementsToo()
        Dim sales As New MMGroup("Sales", "", False, False, False, Nothing, False)
        Dim region As New MMDimension("Region")
        Dim north As New GroupAxis(sales, TimeAxis.Primary, New MMElements From {New MMElement("North", region)})
        Dim south As New GroupAxis(sales, TimeAxis.Primary, New MMElements From {New MMElement("South", region)})
        ' Same group and axis but different elements give unequal keys.
        Assert.False(north.Equals(south))
        ' Nothing and an empty MMElements count as the same elements.
        Assert.True(New GroupAxis(sales, TimeAxis.Primary, Nothing).Equals(New GroupAxis(sales, TimeAxis.Primary, New MMElements)))
    End Sub

    <Fact>
    Public Sub GroupAxisOfOneElementIsOneKeyWhateverTheCaseOfItsDimension()
        Dim sales As New MMGroup("Sales", "", False, False, False, Nothing, False)
        Dim north As New GroupAxis(sales, TimeAxis.Primary, New MMElements From {New MMElement("North", New MMDimension("Region"))})
        Dim northAgain As New GroupAxis(sales, TimeAxis.Primary, New MMElements From {New MMElement("North", New MMDimension("REGION"))})
        ' The dimension names differ only in case, and the set keeps one entry, so both equality
        ' and hash code ignore that case.
        Assert.Single(New HashSet(Of GroupAxis) From {north, northAgain})
    End Sub

    <Fact>
    Public Sub DimensionsOfOneNameAreOneKey()
        Dim dims As New HashSet(Of MMDimension) From {New MMDimension("Region"), New MMDimension("REGION")}
        Assert.Equal(1, dims.Count)
    End Sub

    <Fact>
    Public Sub EmptyDimensionListsAreOneKey()
        Assert.Single(New HashSet(Of MMDimensions) From {New MMDimensions, New MMDimensions})
    End Sub

    <Fact>
    Public Sub DimensionCanReturnToSegments()
        ' Setting Alternatives first shows the property can be set back to Segments.
        Dim region As New MMDimension("Region") With {.AlternativesOrSegments = SubscriptTreatmentType.Alternatives}
        region.AlternativesOrSegments = SubscriptTreatmentType.Segments
        Assert.Equal(SubscriptTreatmentType.Segments, region.AlternativesOrSegments)
    End Sub

    <Fact>
    Public Sub UndoAndRedoOfAnElementsValueTellBoundViews()
        Dim history = ModelMaker.UndoManager.Instance
        ' The shared UndoManager is swapped for a fresh one so undo steps from other code do not
        ' interfere; the Finally puts the old one back.
        ModelMaker.UndoManager.Instance = New ModelMaker.UndoManager()
        Try
            Dim year As New MMElementNumeric(2024, New MMDimensionNumeric("Year"))
            Dim day As New MMElementDate(#1/1/2024#, New MMDimension("Day"))
            year.NumericValue = 2025
            day.DateValue = #1/2/2024#
            ' Both changes are made before the handlers are attached, so only the undo and redo
            ' notifications are collected.
            Dim changed As New List(Of String)
            AddHandler year.PropertyChanged, Sub(s, e) changed.Add(e.PropertyName)
            AddHandler day.PropertyChanged, Sub(s, e) changed.Add(e.PropertyName)
            ' The first Undo reverts the later change (DateValue) and the second reverts
            ' NumericValue to 2024. Redo then sets it back to 2025, which gives the expected
            ' values and notification order.
            ModelMaker.UndoManager.Instance.Undo()
            ModelMaker.UndoManager.Instance.Undo()
            ModelMaker.UndoManager.Instance.Redo()
            Assert.Equal(2025, year.NumericValue)
            Assert.Equal(#1/1/2024#, day.DateValue)
            Assert.Equal({"DateValue", "NumericValue", "NumericValue"}, changed)
        Finally
            ModelMaker.UndoManager.Instance = history
        End Try
    End Sub

    <Fact>
    Public Sub MistypedNumericRangeIsAnInvalidElement()
        ' "2O25" has the letter O in place of a zero, so the range is not a valid numeric element.
        Assert.Throws(Of CalmetoElementInvalidException)(Function() MMElements.GetInstanceIfElementsValid({"2020:2O25"}, New MMDimensionNumeric("Year")))
    End Sub

    <Fact>
    Public Sub OneToOneElementListIgnoresSpacesAndCase()
        Dim dims As New MMDimensions From {
            New MMDimension("Region", New MMElements({New MMElement("North"), New MMElement("South")})),
            New MMDimension("Year", New MMElements({New MMElement("2020"), New MMElement("2021")}))}
        ' "north, 2021" is matched against the listed elements regardless of case and spaces. It
        ' is written back in the elements' own spelling, without the space.
        Assert.Equal("North,2021", New MMElements("north, 2021", dims, True).ToString())
    End Sub

End Class
