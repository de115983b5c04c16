/*
 * Gathers the user's selected entities from the active drawing and aligns them to a guide curve,
 * which comes from PickByLine or from two picked points. The constructor takes the selection right
 * away. Callers can then set the alignment reference, the mode and the line-extension option
 * before calling Start, which builds a Transformation and evaluates it. Debug mode is one static
 * flag for the class: it is read once from a named dictionary record and written back by
 * ToggleDebug.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Mitero.Translations;
using BrimeRix.ACADLib;
using System.Collections.Generic;

namespace BrimeRix.Acad.Tools;

public partial class Align
{
    internal enum PickMode : byte
    {
        GuideLine,
        TwoPoints
    }

    public enum Dialog : byte
    {
        None,
        LivePreview
    }

    private const string DictionaryName = "MITERO_Align";
    private const string RecordName = "Debug";
    private static bool _debugMode;
    private readonly Database _database = Application.DocumentManager.MdiActiveDocument.Database;
    private readonly Editor _editor = Application.DocumentManager.MdiActiveDocument.Editor;
    private readonly List<Entity> _selectedEntities = new();
    private readonly Dialog _dialogType;
    private Curve? _guideLine;
    private EntityBounding.Align _boundingAlign;
    private EntityBounding.Mode _boundingMode;
    private bool _visualizeLineExtensions;

    private PickMode _pickMode;

    /// <summary>
    /// Runs once, against whichever document is active when the class is first used; a failed read
    /// counts as debug off.
    /// </summary>
    static Align()
    {
        Document doc = Application.DocumentManager.MdiActiveDocument;
        double x = 0;

        if (!Dict.DctGet(doc, DictionaryName, RecordName, ref x)) x = 0;
        _debugMode = x > 0;
    }

    public int SelectedEntities => _selectedEntities.Count;
    public bool HasGuideline => _guideLine != null;
    public bool Debug => _debugMode;

    /// <summary>
    /// The selection prompt runs here, so the entity list is filled before Start; a cancelled
    /// prompt leaves it empty.
    /// </summary>
    internal Align(Transaction tr, Dialog dialogType = Dialog.None)
    {
        _dialogType = dialogType;
        _guideLine = null;
        Spit("");
        if (_debugMode) Spit("Debug mode");
        GetSelectedObjects(tr);
    }

    /// <summary>
    /// Stores 1 or 0 so the flag is kept in the drawing and read again by the static constructor.
    /// </summary>
    public static void ToggleDebug()
    {
        Document doc = Application.DocumentManager.MdiActiveDocument;
        Editor ed = Application.DocumentManager.MdiActiveDocument.Editor;

        _debugMode = !_debugMode;
        double x = _debugMode ? 1 : 0;
        Dict.DctSet(doc, DictionaryName, RecordName, x);
        ed.WriteMessage($"MITERO_Align: Debug mode = {(x > 0 ? "ON" : "OFF")}\n");
    }

    public void Start(Transaction tr)
    {
        if (_selectedEntities.Count == 0)
        {
            Spit("Please select at least one object.".Translate());
            return;
        }

        // The || short-circuits, so PickBy2Points runs only when PickByLine returns false.
        // PickBy2Points returns false when the mode isn't TwoPoints or the user types Line, and
        // the loop then tries again. A cancel returns true with no guide, which ends the loop and
        // leads to the return below.
        while (_guideLine is null && !(PickByLine(tr) || PickBy2Points())) { }

        if (_guideLine is null) return;
        Transformation? alignment = null;
        if (_dialogType == Dialog.LivePreview)
        {
            // The preview always starts with Center and Inside, not the configured fields; if the
            // dialog isn't cancelled, the ??= below keeps this same instance.
            alignment = new Transformation(_guideLine, _selectedEntities, EntityBounding.Align.Center, EntityBounding.Mode.Inside);
            alignment.ShowBoundingBoxes();

            var form = new AlignFormLivePreview() { cnt = this, transform = alignment, StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen };
            var res = Application.ShowModalDialog(form);
            if (res == System.Windows.Forms.DialogResult.Cancel) return;
        }
        // Without a preview, the values from AlignBy and AlignMode are used; if they were never
        // set, they are the enums' zero members.
        alignment ??= new Transformation(_guideLine, _selectedEntities, _boundingAlign, _boundingMode);

        if (_visualizeLineExtensions) alignment.VisualizeLineExtensions(true);
        alignment.Evaluate(false);
    }

    public void AlignBy(EntityBounding.Align alignBy)
    {
        _boundingAlign = alignBy;
    }

    public void AlignMode(EntityBounding.Mode mode)
    {
        _boundingMode = mode;
    }

    public void VisualizeLineExtensions(bool allow = true)
    {
        _visualizeLineExtensions = allow;
    }

    /// <summary>
    /// Prompts again and returns the count; the old entities stay if the prompt fails.
    /// </summary>
    internal int PickObjects(Transaction tr)
    {
        GetSelectedObjects(tr);
        return _selectedEntities.Count;
    }

    private void Spit(string msg) => _editor.WriteMessage($"{msg}\n");

    /// <summary>
    /// The quiet path takes the pre-picked (implied) selection instead of prompting.
    /// </summary>
    private void GetSelectedObjects(Transaction tr, bool quiet = false)
    {
        _ = _database.TransactionManager;
        PromptSelectionResult res = null!;
        if (quiet) res = _editor.SelectImplied();
        else res = _editor.GetSelection();

        if (res.Status == PromptStatus.OK)
        {
            // The list is cleared only on success, so a cancelled prompt keeps the earlier
            // selection.
            _selectedEntities.Clear();
            foreach (ObjectId id in res.Value.GetObjectIds())
            {
                var ent = tr.GetObject(id, OpenMode.ForRead) as Entity;
                _selectedEntities.Add(ent!);
            }
        }

        // Clears the implied selection so a later quiet call won't pick the same objects up again.
        _editor.SetImpliedSelection([]);
    }

    /// <summary>
    /// Returns true when a line is built or the user cancels; returns false when the mode isn't
    /// TwoPoints or the user switches to Line.
    /// </summary>
    private bool PickBy2Points()
    {
        if (_pickMode != PickMode.TwoPoints) return false;
        var invalid = "Invalid selection. Pick a point or select one of the available options.".Translate();
        var msg = "Pick {0}. point or:".Translate() + " ";

        int stepolja = 1;
        Point3d s = Point3d.Origin;
        var options = new PromptPointOptions("")
        {
            AllowNone = true,
            AppendKeywordsToMessage = true
        };
        options.Keywords.Add("Line", "Line".Translate());

        // The step counter goes 1 then 2; the second prompt shows a rubber band from the first
        // point.
        while (stepolja <= 2)
        {
            options.Message = "\n" + string.Format(msg, stepolja);
            if (stepolja == 2)
            {
                options.BasePoint = s;
                options.UseBasePoint = true;
            }
            PromptPointResult pp = _editor.GetPoint(options);
            switch (pp.Status)
            {
                case PromptStatus.Keyword:
                    if (pp.StringResult == "Line")
                    {
                        _pickMode = PickMode.GuideLine;
                        return false;
                    }
                    Spit(invalid);
                    break;
                case PromptStatus.OK:
                    if (stepolja == 2)
                    {
                        // GetPoint returns UCS coordinates, so both points are flattened to Z=0
                        // and moved to world space; with the UCS origin at (10,0,0), a pick at
                        // (5,0) becomes (15,0,0).
                        Point3d f = TransformUCS(new(pp.Value.X, pp.Value.Y, 0));
                        s = TransformUCS(s);
                        _guideLine = new Line(s, f);
                        return true;
                    }
                    if (stepolja == 1)
                    {
                        s = new(pp.Value.X, pp.Value.Y, 0);
                        stepolja++;
                    }
                    break;
                // Enter with no point is rejected and the same step is asked again.
                case PromptStatus.None:
                    Spit(invalid);
                    break;
                case PromptStatus.Cancel:
                    _guideLine = null;
                    return true;
                // Any other status asks for the same step again.
                default:
                    continue;
            }
        }

        return false;
    }

    private Point3d TransformUCS(in Point3d pt) => pt.TransformBy(_editor.CurrentUserCoordinateSystem);
}
