using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;

namespace BrimeRix.Acad.registration
{
    /// <summary>
    /// Picks a station on a curve for the polyline wipeout: the cursor is taken to the closest point
    /// of mPline (the curve seen from above), and a marker line is drawn across the curve there.
    /// Before the first pick mStation holds the wipeout offset, which sets the marker's half length;
    /// after each pick it holds the station (distance along mPline). While the end is picked
    /// (mStartPtSet) the piece from the start station on is shown as a footprint in _markers.
    /// </summary>
    public class CJigRegion : EntityJig
    {
        public Curve mPline;
        public double mStation;
        public string mTxt;
        public bool mStartPtSet;
        public Point3d mReionStart;
        public Point3d mStartPoint;
        public Point3d mEndPoint;
        public DBObjectCollection _markers = new DBObjectCollection();

        private double _startStation;
        private bool _startTaken;
        private double _halfLength = -1;
        private Point3d _cursor;

        public CJigRegion(Line marker) : base(marker)
        {
        }

        protected override SamplerStatus Sampler(JigPrompts prompts)
        {
            if (_halfLength < 0) _halfLength = mStation > 0 ? mStation : 1;
            var opts = new JigPromptPointOptions(mTxt);
            if (!mStartPtSet) opts.Keywords.Add("Entire");
            opts.UserInputControls = UserInputControls.Accept3dCoordinates | UserInputControls.NullResponseAccepted;
            PromptPointResult res = prompts.AcquirePoint(opts);
            if (res.Status == PromptStatus.Keyword) return SamplerStatus.OK;
            if (res.Status != PromptStatus.OK) return SamplerStatus.Cancel;
            if (res.Value.IsEqualTo(_cursor)) return SamplerStatus.NoChange;
            _cursor = res.Value;
            return SamplerStatus.OK;
        }

        protected override bool Update()
        {
            if (mStartPtSet && !_startTaken) { _startStation = mStation; _startTaken = true; }
            var onCurve = mPline.GetClosestPointTo(new Point3d(_cursor.X, _cursor.Y, 0), false);
            mStation = mPline.GetDistAtPoint(onCurve);
            var across = mPline.GetFirstDerivative(mPline.GetParameterAtPoint(onCurve)).GetNormal().CrossProduct(Vector3d.ZAxis) * _halfLength;
            mStartPoint = onCurve + across;
            mEndPoint = onCurve - across;
            var marker = (Line)Entity;
            marker.StartPoint = mStartPoint;
            marker.EndPoint = mEndPoint;
            if (mStartPtSet) ShowFootprint();
            return true;
        }

        /// <summary>The piece of the curve between the start station and the cursor.</summary>
        private void ShowFootprint()
        {
            var tm = TransientManager.CurrentTransientManager;
            foreach (DBObject old in _markers) tm.EraseTransient(old, new IntegerCollection());
            _markers.Clear();
            double a = System.Math.Min(_startStation, mStation), b = System.Math.Max(_startStation, mStation);
            if (b - a <= 0) return;
            var parameters = new DoubleCollection();
            if (a > 0) parameters.Add(mPline.GetParameterAtDistance(a));
            parameters.Add(mPline.GetParameterAtDistance(b));
            var pieces = mPline.GetSplitCurves(parameters);
            var piece = pieces[a > 0 ? 1 : 0];
            _markers.Add(piece);
            tm.AddTransient(piece, TransientDrawingMode.Highlight, 128, new IntegerCollection());
        }
    }
}
