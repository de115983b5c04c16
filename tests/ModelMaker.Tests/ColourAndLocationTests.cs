/*
 * Exercises the colourer and the spreadsheet-location store that are used when model variables are
 * written to a workbook, using SpreadsheetGear workbooks and Moq mocks of source variables. The
 * colourer test walks a variable tree whose first entry has a local clone with no used functions.
 * The location tests store cells under element subscripts, then look them up by full address or by
 * part of a subscript.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.Serialization;
using FenbeRo;
using Moq;
using SpreadsheetGear;
using Xunit;

namespace ModelMaker.Tests
{
	/// <summary>
	/// Pieces of the model-to-workbook build (FenbeRo) that colour and record the cells of the variables.
	/// </summary>
	public class ColourAndLocationTests
	{
		[Fact]
		public void ColouringGoesOnPastALocalCloneWithNoOriginal()
		{
			// A's local clone uses nothing; B, a report line after A, is still coloured as an export.
			IRange cell = Factory.GetWorkbook().Worksheets[0].Cells["C2"];
			// Mock.Of with a predicate makes each property listed in it return the given value.
			var clone = Mock.Of<ISourceModelVariable>(v => v.IsLocalClone == true && v.UsedFunctions == new SourceModelVariables());
			var a = Mock.Of<ISourceModelVariable>(v => v.Group == new MMGroup("G", "G", false, false, false, null, false)
				&& v.UsedFunctionsLocal == new SourceModelVariables { { new VariableNameAndType("A clone", false, TimeAxis.Primary), clone } });
			var b = Mock.Of<ISourceModelVariable>(v => v.GetWhereInExcel(null, true, It.IsAny<TimeAxis>()) == cell);
			var tree = new SourceModelVariables { { new VariableNameAndType("A", false, TimeAxis.Primary), a }, { new VariableNameAndType("B", true, TimeAxis.None), b } };
			// GetUninitializedObject skips the constructor, so the private sheet list is set by
			// reflection to an empty list, giving a sheet collection with no sheets.
			var noSheets = (WorksheetsExtended)FormatterServices.GetUninitializedObject(typeof(WorksheetsExtended));
			typeof(WorksheetsExtended).GetField("_sheets", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(noSheets, new List<WorksheetExtended>());

			var colourer = new FASTColourer();
			colourer.FindCellsAndApplyColours(noSheets, tree, true, true);

			Assert.Same(cell, Assert.Single(colourer.ExportsColoured));
		}

		[Fact]
		public void ALocationOnAnotherSheetIsRecordedWithThatSheet()
		{
			IWorkbook book = Factory.GetWorkbook();
			IWorksheet southSheet = book.Worksheets.Add();
			southSheet.Name = "South sheet";
			var region = new MMDimension("Region", new MMElements(new[] { new MMElement("North"), new MMElement("South") }));
			var sales = Mock.Of<ISourceModelVariable>(v => v.Dimensions == new MMDimensions { region });
			// The location class is reached by name in the interface's assembly and constructed
			// with the variable whose dimensions supply its subscripts.
			var locations = (ISpreadsheetLocations)Activator.CreateInstance(typeof(ISpreadsheetLocations).Assembly.GetType("FenbeRo.SpreadsheetLocations"), sales);
			var south = new MMElements { region.Elements["South"] };

			locations.StoreNewLocation(book.Worksheets[0].Cells["C2"], "Sales", new MMElements { region.Elements["North"] }, false, LocationType.StandardOrClosing, TimeAxis.Primary);
			locations.StoreNewLocation(southSheet.Cells["C2"], "Sales", south, false, LocationType.StandardOrClosing, TimeAxis.Primary);

			// The sheet name contains a space, so the full address is quoted; the address belongs
			// to the second location's sheet, not the first.
			Assert.Equal("'South sheet'!$C$2", locations.ExcelFullAddress[south]);
		}

		[Fact]
		public void PartOfTheSubscriptFindsTheLocationThatHoldsIt()
		{
			IWorkbook book = Factory.GetWorkbook();
			var region = new MMDimension("Region", new MMElements(new[] { new MMElement("North"), new MMElement("South") }));
			var product = new MMDimension("Product", new MMElements(new[] { new MMElement("Apples"), new MMElement("Pears") }));
			var sales = Mock.Of<ISourceModelVariable>(v => v.Dimensions == new MMDimensions { region, product });
			var locations = (ISpreadsheetLocations)Activator.CreateInstance(typeof(ISpreadsheetLocations).Assembly.GetType("FenbeRo.SpreadsheetLocations"), sales);

			locations.StoreNewLocation(book.Worksheets[0].Cells["C2"], "Sales", new MMElements { region.Elements["North"], product.Elements["Pears"] }, false, LocationType.StandardOrClosing, TimeAxis.Primary);

			// Looking up Pears alone finds the North-and-Pears cell; nothing was stored for
			// Apples, so that lookup gives null.
			Assert.Equal("$C$2", locations.Item(new MMElements { product.Elements["Pears"] }, false).Address);
			Assert.Null(locations.Item(new MMElements { product.Elements["Apples"] }, false));
		}
	}
}
