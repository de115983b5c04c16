using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Mitero.Translations;

namespace BrimeRix.Acad.Tools;

public partial class Align
{
    /// <summary>
    /// Picks the guide line: any curve of the drawing. Returns false without prompting while in
    /// two-points mode, and false after the Points keyword switches to it, so the loop in Start goes
    /// on to the point picker. A cancelled prompt returns true with no line.
    /// </summary>
    private bool PickByLine(Transaction tr)
    {
        if (_pickMode != PickMode.GuideLine) return false;
        var options = new PromptEntityOptions("\n" + "Select guide line or:".Translate() + " ")
        {
            AllowNone = true,
            AppendKeywordsToMessage = true
        };
        options.Keywords.Add("Points", "Points".Translate());
        options.SetRejectMessage("\n" + "The guide line must be a curve.".Translate());
        options.AddAllowedClass(typeof(Curve), false);

        while (true)
        {
            PromptEntityResult per = _editor.GetEntity(options);
            switch (per.Status)
            {
                case PromptStatus.Keyword:
                    if (per.StringResult == "Points")
                    {
                        _pickMode = PickMode.TwoPoints;
                        return false;
                    }
                    break;
                case PromptStatus.OK:
                    _guideLine = tr.GetObject(per.ObjectId, OpenMode.ForRead) as Curve;
                    return true;
                case PromptStatus.Cancel:
                    _guideLine = null;
                    return true;
            }
            Spit("Invalid selection. Select a line or choose an option.".Translate());
        }
    }
}
