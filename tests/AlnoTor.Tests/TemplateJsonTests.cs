/*
 * Checks JSON saving of the parametric templates through Json.NET with the project's
 * Point3dConverter. A sidewalk with one curb loop is written and read back, and its type, names,
 * flags, lane width, curb base point, loop points and loop attributes must match. A point written
 * without Z must fail to read.
 */
using System.Collections.Generic;
using AlnoTor;
using Autodesk.AutoCAD.Geometry;
using Newtonsoft.Json;
using Xunit;

public class TemplateJsonTests
{
    [Fact]
    public void SidewalkWithCurbsIsSavedAndReadBack()
    {
        var sidewalk = new MiteroModelerParamerticSidewalkMgd { Name = "walk", HTarget = "2A", IsEndCurbEnabled = false };
        sidewalk.Lane.Width = 1.5;
        sidewalk.StartCurb.BasePoint = new Point3d(1, 2, 3);
        sidewalk.StartCurb.Geometry.Add(new MiteroGradingLoopMgd(
            new List<Point3d> { new Point3d(0, 0, 0), new Point3d(0.15, -0.5, 0.2) }, true, "CURB", "Concrete", 3, "", "curb"));

        string json = JsonConvert.SerializeObject(sidewalk, new Point3dConverter());
        var back = JsonConvert.DeserializeObject<MiteroModelerParamerticSidewalkMgd>(json, new Point3dConverter());

        // ParametricTemplateType is never set in the test, so the sidewalk type must supply it
        // again after reading.
        Assert.Equal(MiteroModelerParametricTemplateMgd.MiteroParametricTemplateType.ParametricSidewalk, back.ParametricTemplateType);
        Assert.Equal(("walk", "2A", false, 1.5), (back.Name, back.HTarget, back.IsEndCurbEnabled, back.Lane.Width));
        Assert.Equal(new Point3d(1, 2, 3), back.StartCurb.BasePoint);
        MiteroGradingLoopMgd loop = Assert.Single(back.StartCurb.Geometry);
        Assert.Equal(new[] { new Point3d(0, 0, 0), new Point3d(0.15, -0.5, 0.2) }, loop.Geometry);
        // The colour goes in as the int literal 3 and is compared as the unsigned 3u, so Color is
        // an unsigned number.
        Assert.Equal((true, "CURB", "Concrete", 3u, "curb"), (loop.IsClosed, loop.Layer, loop.Material, loop.Color, loop.Name));
    }

    [Fact]
    public void PointWithoutZIsRefused()
    {
        // Point3dConverter needs X, Y and Z: JSON that has only X and Y throws rather than giving
        // a point with Z set to 0.
        Assert.ThrowsAny<System.Exception>(() => JsonConvert.DeserializeObject<Point3d>("{\"X\":1,\"Y\":2}", new Point3dConverter()));
    }
}
