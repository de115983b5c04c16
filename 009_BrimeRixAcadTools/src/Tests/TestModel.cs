/*
 * Holds the fixed inputs and expected-result references for automated tool tests. A TestSettings
 * base names a drawing to load, an entity handle to process, and a drawing plus handle to compare
 * against, while subclasses add each tool's own parameters. The static lists at the end are the
 * test cases themselves, one settings object per case, and every caller shares them because they
 * are static fields. Cases that reuse a source drawing differ by handle or by parameters.
 */
using System.Collections.Generic;
using Autodesk.AutoCAD.Geometry;
using BrimeRix.Acad.Tools.Tools.LabelElevation;

namespace BrimeRix.Acad.Tools.Tests
{
    public class TestModel
    {
        public class Rezultati
        {
            public bool RezultatTesta;
            public string ImeTesta; // Koji sam test radio.
            public bool RunTest;    // Da li želim da testiram. Provera da se ne bi desilo da neke metode nisu testirane bez mog znanja.
        }

        /// <summary>
        /// Keeps one label, identified by handle, with two strings, LabelString and
        /// LabelTestString, plus a bool result, so an actual text and a reference text can sit side
        /// by side.
        /// </summary>
        public class FLRezultati
        {
            public string LabelHandle;
            public string LabelString;
            public string LabelTestString;
            public bool FLTestResult;
        }

        /// <summary>
        /// The three lists start empty rather than null, so callers can Add to them straight away;
        /// list_dif holds integers, not strings like the other two.
        /// </summary>
        public class Compare_Model
        {
            public string xls1;
            public string xls2;
            public List<string> list1 = new List<string> { };
            public List<string> list2 = new List<string> { };
            public List<int> list_dif = new List<int> { };
        }

        // =========================
        // TEST SETTINGS
        // =========================
        public class TestSettings
        {
            public string name { get; set; } // Ime testa koji zelimo da radimo.
            public string fileToLoad { get; set; } // Fajl za ucitavanje
            public string handleToProces { get; set; } // Handle koji obradjujemo u testu
            public string fileToCompare { get; set; } // Fajl sa kojim bismo trebali da se uporedjujemo
            public string handleToCompare { get; set; } // Handle entiteta koji treba da bude rezultat testa, kako bismo poredili sa onim sto je program dobio.
        }

        /// <summary>
        /// Stands apart from TestSettings: it loads no drawing and names no handles, and describes
        /// its input only by points, an elevation and the label defaults.
        /// </summary>
        public class LabelElevationTestSettings
        {
            public string name { get; set; } // Ime testa koji zelimo da radimo.
            public Point3d basePoint { get; set; }
            public double basePointElevation { get; set; }
            public Point3d pickPoint { get; set; }
            public ElevationLabelDefaults LabelElevParams { get; set; }
        }
        /// <summary>
        /// Extends the base with an output file; its one case below leaves both handles null and
        /// compares against a text file instead of a drawing.
        /// </summary>
        public class WriteXYZTestSettings : TestSettings
        {
            public string fileToWrite { get; set; } // Ime fajla u koji upisujemo ono sto smo obradjivali, tj izvrsen test.
        }
        public class ConvertTo3DpolyTestSettings : TestSettings
        {
            public double MidOrdinateDistance { get; set; }
        }
        public class Offset3DTestSettings : TestSettings
        {
            public Offset3DDefaults offset3dParams { get; set; }
        }
        public class PolylineWipeoutTestSettings : TestSettings
        {
            public double start { get; set; } // Start
            public double end { get; set; } // End
            public PolylineWipeoutDefaults polyWipeoutParams { get; set; }
        }
        public class LabelSlopeTestSettings : TestSettings
        {
            public WriteSlopeLabelDefaults labelSlopeParams { get; set; }
        }
        //======================================

        public static List<string> fllist1 = new List<string> { "a0.000%", "a0.421%", "a-1.276%" };
        /// <summary>
        /// Each of these two lists, like fllist1, holds three strings made of the letter a followed
        /// by a signed percentage with three decimals, e.g. "a-6.204%".
        /// </summary>
        public static List<string> fllist2 = new List<string> { "a-6.204%", "a5.269%", "a-7.832%" };

        /// <summary>
        /// Entity handles are hexadecimal strings that identify entities only within one drawing,
        /// so these four values mean something only against the drawing the test opens.
        /// </summary>
        public static List<string> PipeEditorHandle = new List<string> { "2ca3", "2d12", "2cbd", "2d01" };

        /// <summary>
        /// Static with a public setter, so its value lasts for the process and is shared by every
        /// test that reads it; it stays null until something assigns it.
        /// </summary>
        static public string CogoPointUdpName { get; set; }

        /// <summary>
        /// The pick point differs from the base point only in Y, by 12.3456789, which has more
        /// digits than the Decimals = 2 setting; basePointElevation matches the base point's Z of
        /// 0.
        /// </summary>
        public static List<LabelElevationTestSettings> LabelElevationTestSettingsList = new List<LabelElevationTestSettings> {
            new LabelElevationTestSettings{
                name="Label Elevation Test",
                LabelElevParams = new ElevationLabelDefaults{
                    BlockName = "MITERO_ELEVATION_LABEL1",
                    BlocksFileName = "C:\\ProgramData\\Autodesk\\ApplicationPlugins\\MiteroToolkitForAutoCAD.bundle\\Contents\\Resources\\Mitero_elevation_labels.dwg",
                    Decimals = 2,
                    Scale = 1
                },
                basePoint = new Autodesk.AutoCAD.Geometry.Point3d(0,0,0),
                basePointElevation = 0,
                pickPoint = new Autodesk.AutoCAD.Geometry.Point3d(0.0000000, 12.3456789, 0.0000000)
            }
        };

        public static List<WriteXYZTestSettings> WriteXYZTestSettingsList = new List<WriteXYZTestSettings> {
            new WriteXYZTestSettings{ name="WriteXYZ Test 1", fileToLoad="Podloga_sivo.dwg", fileToWrite = "WriteXYZtest.txt", fileToCompare="Podloga_sivo.xyz" }
        };
        /// <summary>
        /// Both offsets are 1, and EraseObject is given as the string "No", not as a bool.
        /// </summary>
        public static List<Offset3DTestSettings> Offset3DTestSettingsList = new List<Offset3DTestSettings> {
            new Offset3DTestSettings{
                name="Offset3D Test 1",
                fileToLoad="3Dline.dwg",
                handleToProces="6679",
                fileToCompare="3Dline_with3Doffset.dwg",
                handleToCompare="52a",
                offset3dParams = new Offset3DDefaults
                {
                    HorizontalOffset= 1,
                    VerticalOffset = 1,
                    MidOrdinateDist = 0.01,
                    EraseObject = "No"
                }
            }
        };
        /// <summary>
        /// Both cases share Offset 0.1 and midOrdDist 0.001 and differ in drawing, handle and
        /// start/end range; the first reuses entity 6679 in 3Dline.dwg, the same one the Offset3D
        /// case processes, and the second starts its range at 0.
        /// </summary>
        public static List<PolylineWipeoutTestSettings> PolyWipeoutTestSettingsList = new List<PolylineWipeoutTestSettings>{
            new PolylineWipeoutTestSettings {
                name="Polyline Wipeout Test",
                fileToLoad="3Dline.dwg",
                handleToProces="6679",
                fileToCompare="3Dline_wipeout.dwg",
                handleToCompare="5f0",
                start= 1.6601155275705373,
                end= 9.3621622573872633,
                polyWipeoutParams = new PolylineWipeoutDefaults {
                    Offset = 0.1,
                    midOrdDist = 0.001
                }
            },
            new PolylineWipeoutTestSettings {
                name="Polyline Wipeout Test 2",
                fileToLoad="circle.dwg",
                handleToProces="570",
                fileToCompare="circle_fullWipeout.dwg",
                handleToCompare="602",
                start= 0.0000000,
                end= 12.1978368538099422,
                polyWipeoutParams = new PolylineWipeoutDefaults {
                    Offset = 0.1,
                    midOrdDist = 0.001
                }
            }
        };
        /// <summary>
        /// Both cases process entity 6678 in 3Dline.dwg, not the 6679 used above, and compare
        /// against different drawings; they differ in Grade, TextHeight 0.1 vs 0.2, TextOffset 0.1
        /// vs 1 and ResultPrecision 9 vs 5.
        /// </summary>
        public static List<LabelSlopeTestSettings> labelSlopeTestSettingsList = new List<LabelSlopeTestSettings> {
            new LabelSlopeTestSettings{
                name="Label Slope Test",
                fileToLoad="3Dline.dwg",
                handleToProces="6678",
                fileToCompare="3DlineLabeled.dwg",
                handleToCompare="604",
                labelSlopeParams = new WriteSlopeLabelDefaults
                {
                    Grade = true,
                    slope3D = true,
                    TextHeight = 0.1,
                    TextOffset = 0.1,
                    ResultPrecision = 9,
                    Prefix = "prefix",
                    Suffix = "suffix",
                    ColorIntPositive = 3,
                    ColorIntNegative = 1,
                    CreateNewLayer = false
                }
            },
            new LabelSlopeTestSettings{
                name="Label Slope Test 2",
                fileToLoad="3Dline.dwg",
                handleToProces="6678",
                fileToCompare="3DlineLabeled2.dwg",
                handleToCompare="52f",
                labelSlopeParams = new WriteSlopeLabelDefaults
                {
                    Grade = false,
                    slope3D = true,
                    TextHeight = 0.2,
                    TextOffset = 1,
                    ResultPrecision = 5,
                    Prefix = "prefix",
                    Suffix = "suffix",
                    ColorIntPositive = 3,
                    ColorIntNegative = 1,
                    CreateNewLayer = false
                }
            }
        };
    }
}
