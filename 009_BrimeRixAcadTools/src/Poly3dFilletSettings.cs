/*
 * Plain settings object for the 3D polyline fillet; a new instance starts with mid-ordinate
 * distance 0.01 and default radius 1.
 */
using BrimeRix.ACADLib;
using Newtonsoft.Json;

namespace BrimeRix.Acad.Tools
{
    public class Poly3dFilletSettings
    {
        public double MidOrdinateDistance;
        public double DefaultRadius;

        public Poly3dFilletSettings()
        {
            MidOrdinateDistance = 0.01;
            DefaultRadius = 1;
        }
    }
}
