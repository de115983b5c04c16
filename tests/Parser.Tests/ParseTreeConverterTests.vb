' Checks that ParseTreeConverter turns a parsed formula into a flat token sequence, and that the
' converter records the dimensions it collapses or expands and every error it finds. Convert
' parses through ParserCached and joins Eval's tokens with single spaces, so each expected string
' lists tokens separated that way. ErrorsFound accumulates over all calls on one converter, which
' is why the counts grow within a test. SELECT and LOOKUP need a model of items with dimensions,
' built here from the Item class; with Nothing as the model, a lookup fails.
Imports System.Linq
Imports Parser
Imports Xunit

Public Class ParseTreeConverterTests

	''' <summary>
	''' Eval yields the converted tokens, and joining them with one space gives the compact form the
	''' assertions compare against.
	''' </summary>
	Private Shared Function Convert(formula As String, converter As ParseTreeConverter) As String
		Return String.Join(" ", converter.Eval(ParserCached.ParserTreeFor(formula)))
	End Function

	<Fact>
	Public Sub PastFunctionBecomesAnEarlierColumnRange()
		Dim converter As New ParseTreeConverter(Nothing, "Item", "Period")
		' PASTMEAN keeps MEAN and puts an earlier-column range before the array. PASTVALUES leaves
		' only the range and the array, and the rest of the formula, * 2, follows them.
		Assert.Equal("MEAN ( { EARLIER COLUMN T0 } , { Sales } )", Convert("PASTMEAN([Sales],1)", converter))
		Assert.Equal("{ EARLIER COLUMN Fn } , { Sales } * 2", Convert("PASTVALUES([Sales],0,[n])*2", converter))
	End Sub

	<Fact>
	Public Sub OverAndElementNameFunctionsCollapseAndExpandDimensions()
		Dim converter As New ParseTreeConverter(Nothing, "Item", "Period")
		' SUMOVER becomes SUM and adds Region to DimensionsCollapsed. ELEMENTNAME becomes a bare
		' braced token and adds Product to DimensionsExpanded. Naming a dimension leaves
		' DimensionsCollapsedAll False.
		Assert.Equal("SUM ( { Sales } ) + { ELEMENTNAME }", Convert("SUMOVER([Sales],""Region"")+ELEMENTNAME(""Product"")", converter))
		Assert.Equal({"Region"}, converter.DimensionsCollapsed)
		Assert.Equal({"Product"}, converter.DimensionsExpanded)
		Assert.False(converter.DimensionsCollapsedAll)
	End Sub

	<Fact>
	Public Sub BadCallsAreReportedAndStopTheConversion()
		Dim converter As New ParseTreeConverter(Nothing, "Item", "Period")
		' Each bad call both throws CalmetoFormulaException and appends to ErrorsFound in call
		' order, so entry 0 is the NOT given two arguments.
		Assert.Throws(Of FenbeRo.CalmetoFormulaException)(Function() Convert("1+NOT(1,2)", converter))
		Assert.Throws(Of FenbeRo.CalmetoFormulaException)(Function() Convert("PREVIOUSVALUE([Item])", converter))
		Assert.Equal(2, converter.ErrorsFound.Count)
		Assert.Contains("NOT", converter.ErrorsFound(0).Message)

		' Without a list of the model's items, a lookup on a single dimension cannot find its array.
		Assert.Throws(Of FenbeRo.CalmetoFormulaException)(Function() Convert("LOOKUP([Price],[Active])", converter))
	End Sub

	''' <summary>
	''' A model item that only carries a name and its dimensions, as the converter reads them.
	''' </summary>
	Private Class Item
		Inherits FenbeRo.SourceModelVariable
		''' <summary>
		''' Only the name and the dimensions are set. Every other abstract member is either an
		''' auto-property left at its default or a method that throws NotSupportedException, so a
		''' converter path reaching one fails the test instead of passing on made-up data.
		''' </summary>
		Public Sub New(name As String, ParamArray dimensionNames As String())
			MyBase.New(name, FenbeRo.StandardNameEnum.None)
			' Dimension names keep the order given: Price varies by Region, then Product.
			Dimensions = New FenbeRo.MMDimensions(dimensionNames.Select(Function(d) New FenbeRo.MMDimension(d)))
		End Sub
		Public Overrides ReadOnly Property RowTotalDependentName As String
		Public Overrides ReadOnly Property HasRowTotalDependent As Boolean
		Public Overrides ReadOnly Property HasScenarioSelectorDependent As Boolean
		Public Overrides ReadOnly Property ScenarioSelectorDependentName As String
		Public Overrides Property PrimaryEquivalent As FenbeRo.ISourceModelVariable
		Public Overrides Property SecondaryEquivalent As FenbeRo.ISourceModelVariable
		Public Overrides Property ValueFinalPeriod As Object
		Public Overrides ReadOnly Property IsOpeningBalancePointer As Boolean
		Public Overrides ReadOnly Property OpeningBalancePointer As FenbeRo.ISourceModelVariable
		Public Overrides ReadOnly Property IsDelayFunction As Boolean
		Public Overrides ReadOnly Property HasPivotTableLink As Boolean
		Public Overrides ReadOnly Property IsPercent As Boolean
		Public Overrides Property SourceFormula As String
		Public Overrides ReadOnly Property IsInputExpression As Boolean
		Public Overrides ReadOnly Property IsLocalCloneOfSumAbove As Boolean
		Public Overrides ReadOnly Property HasPivotDataFunction As Boolean
		Public Overrides ReadOnly Property ProjectDimensions As FenbeRo.MMDimensions
		Public Overrides Sub SetConstantInput(value As Boolean)
		End Sub
		Public Overrides Function Copy(newFormula As String) As FenbeRo.ISourceModelVariable
			Throw New NotSupportedException()
		End Function
		Public Overrides Function ConstantValue(elementList As FenbeRo.MMElements) As String
			Throw New NotSupportedException()
		End Function
		Public Overrides Function ConstantValue(axis As FenbeRo.TimeAxis, elementList As FenbeRo.MMElements) As String
			Throw New NotSupportedException()
		End Function
		Public Overrides Function LocalClone(pointToClosingBalance As Boolean) As FenbeRo.ISourceModelVariable
			Throw New NotSupportedException()
		End Function
		Public Overrides Function LocalClone(pointToClosingBalance As Boolean, dimensions As FenbeRo.MMDimensions) As FenbeRo.ISourceModelVariable
			Throw New NotSupportedException()
		End Function
		Public Overrides Function MakeReportVariableFromMe(report As FenbeRo.IReport) As FenbeRo.ISourceModelVariable
			Throw New NotSupportedException()
		End Function
	End Class

	<Fact>
	Public Sub SelectAndLookupFollowTheDimensionsOfTheirItems()
		Dim model As New FenbeRo.SourceModelVariables()
		For Each v In {New Item("Price", "Region", "Product"), New Item("Active", "Region")}
			model.Add(New FenbeRo.VariableNameAndType(v), v)
		Next
		' Given a model, SELECT becomes one braced group of the array, the index and the dimension
		' name.
		Dim converter As New ParseTreeConverter(model, "Item", "Period")
		' The selected item varies by Region and Product; the index varies by Region, so only Product is collapsed.
		Assert.Equal("{ SELECT Price Active Product }", Convert("SELECT([Price],[Active],""Product"")", converter))
		Assert.Equal({"Product"}, converter.DimensionsCollapsed)

		' Market is not among Price's dimensions, so the lookup is rejected; Single also proves
		' the SELECT above recorded no error.
		Assert.Throws(Of FenbeRo.CalmetoFormulaException)(Function() Convert("LOOKUP([Price],[Active],""Market"")", converter))
		Assert.Contains("does not appear to vary by 'Market", converter.ErrorsFound.Single().Message)

		' An array that is not in the model is reported as an error of the formula.
		Assert.Throws(Of FenbeRo.CalmetoFormulaException)(Function() Convert("SELECT([Cost],1)", converter))
		' Cost is not in the model, so both the SELECT and the LOOKUP on it fail, taking the count
		' from 1 to 3.
		Assert.Throws(Of FenbeRo.CalmetoFormulaException)(Function() Convert("LOOKUP([Cost],[Active])", converter))
		Assert.Equal(3, converter.ErrorsFound.Count)

		' A dimension given by a variable instead of a string literal is reported too.
		Assert.Throws(Of FenbeRo.CalmetoFormulaException)(Function() Convert("LOOKUP([Price],[Active],[Product])", converter))
		' Each rejected call adds exactly one entry, so the count reaches 4.
		Assert.Equal(4, converter.ErrorsFound.Count)
	End Sub

End Class
