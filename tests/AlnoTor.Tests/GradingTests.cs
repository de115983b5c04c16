/*
 * Two tests on the AlnoTor grading wrappers. The first creates a grading in a new drawing, adds
 * rules through its unmanaged object, sets its drawing options and erases its rules until none are
 * left. The second turns a lane template's handle strings into object ids of a database.
 */
using AlnoTor;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Xunit;

public class GradingTests
{
    [Fact]
    public unsafe void GradingIsCreatedOnTheDrawingGivenRulesSetAndErased()
    {
        var grading = new MiteroGradingMgd();
        Application.DocumentManager.Add(new Database(), "grading.dwg");
        Assert.Equal(1, MiteroGradingMgd.Create(grading));

        // The rules are added through the unmanaged object behind the wrapper. The managed rule
        // list is built afterwards, by the Init call.
        var pGrading = (MiteroDbGrading*)grading.UnmanagedObject;
        MiteroDbGrading.AddRule(pGrading, MiteroDbGradingRule.New());
        MiteroDbGrading.AddRule(pGrading, MiteroDbGradingRule.New());
        // Two rules were added, yet Init with a count of 1 leaves GetRules with exactly one
        // wrapper, and that wrapper's Parent is this grading.
        Assert.True(grading.Init(grading.Idx, 1));
        MiteroGradingRuleMgd rule = Assert.Single(grading.GetRules());
        Assert.Same(grading, rule.Parent);

        grading.SegMaxLength = 2.5;
        grading.CornerType = MiteroGradingMgd.EGradingCornerTypeMgd.eGradingSharpCorners;
        grading.ProfileAlignment = MiteroGradingMgd.EGradingProfileAlignment.eGradingOrthogonal;
        grading.DrawBreaks = true;
        // DrawRays is never set in this test, so its expected false is the value the new grading
        // starts with.
        Assert.Equal((2.5, MiteroGradingMgd.EGradingCornerTypeMgd.eGradingSharpCorners, MiteroGradingMgd.EGradingProfileAlignment.eGradingOrthogonal, true, false),
            (grading.SegMaxLength, grading.CornerType, grading.ProfileAlignment, grading.DrawBreaks, grading.DrawRays));

        // Erase(0, false) succeeds twice, once for each rule added above, and leaves the list
        // empty. A third call on the now empty grading returns false.
        Assert.True(grading.Erase(0, false));
        Assert.Single(grading.GetRules());
        Assert.True(grading.Erase(0, false));
        Assert.Empty(grading.GetRules());
        Assert.False(grading.Erase(0, false));
        grading.Dispose();
    }

    [Fact]
    public void TemplateTargetsAreFoundInTheDrawing()
    {
        var db = new Database();
        // HTarget holds the current layer's handle as text, so HTargetId finds that layer. The
        // test expects ObjectId.Null both for VTarget's handle in this new database and for a null
        // database.
        var lane = new MiteroModelerParamerticLaneMgd { HTarget = db.Clayer.Handle.ToString(), VTarget = "FFFFF" };
        Assert.Equal(db.Clayer, lane.HTargetId(db));
        Assert.Equal(ObjectId.Null, lane.VTargetId(db));
        Assert.Equal(ObjectId.Null, lane.HTargetId(null));
    }
}
