/*
 * Checks DashboardHandler on a SpreadsheetGear workbook that has a Calcs sheet with values and two
 * names, and a Dashboard sheet whose cells call OBXVALUES in different ways. The mocked project
 * gives Revenue a Region dimension, and the mocked source variable maps Revenue, or its US East
 * element, to the matching named range. The theory calls FindCellsWithOBXValues and then
 * ProcessDBCells under both settings of OBXValuesToNamedRange, and checks the rewritten formulas
 * and their results. A second test builds the named range table from the same variable tree.
 */
using System.Collections.Generic;
using Dashboards;
using FenbeRo;
using Moq;
using SpreadsheetGear;
using Xunit;

// The project and the model variable are test doubles (ModelMaker.Tests runs the job with 010's
// Models.Project and the workbook build).
// The option read by ProcessDBCells is one shared setting: the tests of this class run one after another.
public class DashboardHandlerTests
{
    private readonly IWorkbook _book = Factory.GetWorkbook();
    private readonly IWorksheet _dashboard;
    private readonly IName _revenueName;
    private readonly SourceModelVariables _functionTree = new SourceModelVariables();
    private readonly Mock<IProject> _project = new Mock<IProject>();

    public DashboardHandlerTests()
    {
        var calcs = _book.Worksheets[0];
        calcs.Name = "Calcs";
        calcs.Cells["B2"].Value = 10;
        calcs.Cells["C2"].Value = 20;
        calcs.Cells["B3"].Value = 4;
        // Revenue points at B2 (10) and Revenue.US_East at B3 (4); the rewritten cells are checked
        // against these values.
        _revenueName = _book.Names.Add("Revenue", "=Calcs!$B$2");
        var eastName = _book.Names.Add("Revenue.US_East", "=Calcs!$B$3");
        _dashboard = _book.Worksheets.Add();
        _dashboard.Name = "Dashboard";
        _dashboard.Cells["A1"].Formula = "=OBXVALUES(\"Revenue\")*2";
        // Names an item the project cannot find: it is expected as the only alert, with the
        // formula left unchanged.
        _dashboard.Cells["A2"].Formula = "=SUM(1,OBXVALUES(\"Missing\"))";
        // Holds no OBXVALUES call and must stay as written.
        _dashboard.Cells["A3"].Formula = "=SUM(Calcs!B2:C2)";
        _dashboard.Cells["A4"].Formula = "=OBXVALUES(\"Revenue\",\"US East\")";
        // An OBXVALUES call nested inside another function's brackets.
        _dashboard.Cells["A5"].Formula = "=SUM(OBXVALUES(\"Revenue\"))";

        // The Region elements let the handler resolve the "US East" argument that A4 passes.
        var region = new MMDimension("Region", new MMElements(new[] { new MMElement("US East"), new MMElement("Europe") }));
        var node = new Mock<IEquationNode>();
        node.Setup(n => n.Dimensions).Returns(new MMDimensions(new[] { region }));
        _project.Setup(p => p.FindEqnNodeByName("Revenue", false)).Returns(node.Object);
        var revenue = new Mock<ISourceModelVariable>();
        revenue.Setup(v => v.Name).Returns("Revenue");
        revenue.Setup(v => v.GetAssociatedNamedRange(null)).Returns(_revenueName);
        // Matches any element list that contains "US East" and returns the element's own named
        // range.
        revenue.Setup(v => v.GetAssociatedNamedRange(It.Is<MMElements>(e => e != null && e.Contains("US East")))).Returns(eastName);
        revenue.Setup(v => v.ElementCombinations(null)).Returns(new List<MMElements>());
        _functionTree.Add(new VariableNameAndType("Revenue", false, TimeAxis.Primary), revenue.Object);
    }

    [Theory]
    [InlineData(true, "=Revenue*2", "=Revenue.US_East")]
    [InlineData(false, "=Calcs!$B$2*2", "=Calcs!$B$3")]
    public void OBXValuesCellsAreFoundAndLinkedToTheNamedRange(bool toNamedRange, string expected, string expectedElement)
    {
        var alerts = new List<string>();
        var handler = new DashboardHandler(alerts.Add);
        // The option is shared static state, so it is saved here and restored in the finally
        // block.
        var option = ModelMakerOptions.OBXValuesToNamedRange;
        ModelMakerOptions.OBXValuesToNamedRange = toNamedRange;
        try
        {
            handler.FindCellsWithOBXValues(_project.Object, _book);
            Assert.Equal(new[] { "Missing" }, alerts);
            handler.ProcessDBCells(_functionTree);
        }
        finally
        {
            ModelMakerOptions.OBXValuesToNamedRange = option;
        }

        // Sheet-name quotes are stripped before comparing; A1 must evaluate to 10*2 = 20.
        Assert.Equal(expected, _dashboard.Cells["A1"].Formula.Replace("'", ""));
        Assert.Equal(20d, _dashboard.Cells["A1"].Value);
        Assert.Equal("=SUM(1,OBXVALUES(\"Missing\"))", _dashboard.Cells["A2"].Formula);
        Assert.Equal("=SUM(Calcs!B2:C2)", _dashboard.Cells["A3"].Formula);
        Assert.Equal(expectedElement, _dashboard.Cells["A4"].Formula.Replace("'", ""));
        Assert.Equal(4d, _dashboard.Cells["A4"].Value);
        // a call inside another function's brackets leaves that function's bracket
        Assert.Equal(10d, _dashboard.Cells["A5"].Value);
    }

    [Fact]
    public void NamedRangeTableListsTheVisibleNames()
    {
        // Only UnderlyingBook is set up, so the table is written into the test workbook.
        var book = new Mock<IWorkbookExtended>();
        book.Setup(b => b.UnderlyingBook).Returns(_book);

        var sheet = DashboardHandler.InsertNamedRangeTable(_functionTree, book.Object);

        Assert.Equal("Named Ranges", sheet.Name);
        // Row 2 holds the name in A, the variable in C and the quoted absolute address in D; A3
        // stays empty because the tree holds a single variable.
        Assert.Equal(new object[] { "Revenue", "Revenue", "'Calcs'!$B$2" },
            new[] { sheet.Cells["A2"].Value, sheet.Cells["C2"].Value, sheet.Cells["D2"].Value });
        Assert.Null(sheet.Cells["A3"].Value);
    }
}
