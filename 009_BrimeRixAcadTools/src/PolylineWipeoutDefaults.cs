namespace BrimeRix.Acad.Tools
{
    /// <summary>The values of the polyline wipeout's settings, as the regression tests give them.</summary>
    public class PolylineWipeoutDefaults
    {
        public double Offset { get; set; }
        public double midOrdDist { get; set; }
    }
}
