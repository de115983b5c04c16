/*
 * Calls each tool through TestEnv.Call, which builds the same registry as the CLI and parses the
 * tool's JSON result. Most tests write an OBX text file under TestEnv.Root, often the Solar model
 * with one line appended or changed, then assert on fields of the result. ModelA is written once
 * when the class is first used and shared by the tests that only read it. Because tests run one at
 * a time, file names written by different tests can overlap without interfering.
 */
using System.IO;
using System.Linq;
using Newtonsoft.Json.Linq;
using Xunit;

namespace BrateLix.Tests
{
    /// <summary>
    /// Each tool once, through Program.BuildRegistry() as the server and the CLI build it, with the
    /// real engine (016 over 010 ModelMaker) on OBX text models the tests write.
    /// </summary>
    public class ToolsTests
    {
        /// <summary>
        /// Four yearly periods, two constant inputs, two formulas and one report; the parentheses
        /// around Revenue in the report make that line negated, as the outline test checks.
        /// </summary>
        internal const string Solar =
            "<s>Time.Parameters</s>\n<f> [DURATION] = 4{}</f>\n<f> [TIME PERIOD] = Year{}</f>\n<f> [START DATE] = 45292{DATE}</f>\n"
            + "<s>Inputs</s>\n<i> [Capacity] = 100 {MW} constant</i>\n<i> [Tariff] = 55 {USD/MWh} constant</i>\n"
            + "<s>Ops.Revenue</s>\n<f> [Energy yield] = [Capacity]*2190 {MWh}</f>\n<f> [Revenue] = [Energy yield]*[Tariff]/1000 {USD 000S}</f>\n"
            + "<s>Summary</s>\n<r>\n<h>Income</h>\n(Revenue)\n</r>\n";

        /// <summary>
        /// Written once, on the first use of the class, and shared by every test that reads the
        /// unchanged Solar model.
        /// </summary>
        private static readonly string ModelA = TestEnv.Model("a.obx", Solar);

        [Fact]
        public void ValidateReportsUnreadableFiles()
        {
            // A path that does not exist gives file_not_found before any parsing is tried.
            JObject missing = TestEnv.Call("validate", new JObject { ["model_path"] = Path.Combine(TestEnv.Root, "missing.obx") }, isError: true);
            Assert.Equal("file_not_found", (string)missing["error"]["code"]);
            // An existing file whose text is not OBX gives parse_failed.
            JObject junk = TestEnv.Call("validate", new JObject { ["model_path"] = TestEnv.Model("junk.txt", "not a model\n") }, isError: true);
            Assert.Equal("parse_failed", (string)junk["error"]["code"]);
            // The .xlsx extension alone is enough for format_not_supported; the file is empty.
            JObject xlsx = TestEnv.Call("validate", new JObject { ["model_path"] = TestEnv.Model("a.xlsx", "") }, isError: true);
            Assert.Equal("format_not_supported", (string)xlsx["error"]["code"]);
        }

        [Fact]
        public void ValidateFindsTheSeededProblem()
        {
            // Mix adds Capacity (MW) to Tariff (USD/MWh), a unit mismatch the units check must
            // report.
            string model = TestEnv.Model("units.obx", Solar + "<f> [Mix] = [Capacity] + [Tariff] {USD}</f>\n");
            // Only the units check is requested, so the result holds just that check's problems.
            JObject result = TestEnv.Call("validate", new JObject { ["model_path"] = model, ["checks"] = new JArray("units") });
            JToken problem = result["problems"].Single(p => (string)p["item_name"] == "Mix");
            Assert.Equal("You are adding or subtracting something measured in MW from something measured in USD/MWh", (string)problem["message"]);
            Assert.Equal("Ops.Revenue", (string)problem["section_path"]);
        }

        [Fact]
        public void TimeItemsGetTheDesktopsUnits()
        {
            // [Period number] named in a formula is made a placeholder first, then seeded.
            string model = TestEnv.Model("time.obx", Solar + "<f> [Ramp] = [Capacity]*[Period number] {MW}</f>\n");
            // Neither time item is declared in the model text; both are asked for by name.
            JObject items = TestEnv.Call("get_items", new JObject { ["model_path"] = model, ["names"] = new JArray("Period number", "Months per period") });
            // The units come back in request order: Counter for Period number and month for Months
            // per period.
            Assert.Equal(new[] { "Counter", "month" }, items["items"].Select(i => (string)i["units"]));
            // A full validation of the same model, with all checks, finds no problem.
            Assert.True((bool)TestEnv.Call("validate", new JObject { ["model_path"] = model })["valid"]);
        }

        [Fact]
        public void ValidateRunsInFullOnAnArrayWithAReport()
        {
            // The model starts with a Region dimension of two elements, keeps only Solar's
            // time-parameter section (everything before Inputs), then adds Price arrayed over
            // Region, a Sales array and a SUMOVER total that a report lists.
            string model = TestEnv.Model("array.obx", "<d>Region<e>North, South</e></d>\n" + Solar.Substring(0, Solar.IndexOf("<s>Inputs")) + "<s>Inputs</s>\n"
                + "<i> [Price]<a>Region</a> = 7 {USD/unit} constant</i>\n<i> [Volume] = 3 {unit} constant</i>\n<s>Ops</s>\n"
                + "<f> [Sales]<a>Region</a> = [Price]*[Volume]*[Period number] {USD} </f>\n<f> [Total sales] = SUMOVER([Sales]) {USD} </f>\n"
                + "<s>Income statement</s>\n<r>\n<h>Revenue</h>\nTotal sales\n</r>\n");
            JObject result = TestEnv.Call("validate", new JObject { ["model_path"] = model });
            // The whole run on the arrayed model raises no warnings.
            Assert.Empty((JArray)result["warnings"]);
        }

        [Fact]
        public void ValidateReportsAWrongArgumentCount()
        {
            // IF is given four arguments and ROUND one, so each call has a wrong argument count.
            string model = TestEnv.Model("args.obx", Solar + "<f> [Bad] = IF([Capacity]>1, 1, 2, 3) {USD}</f>\n<f> [Rounded] = ROUND([Capacity]) {MW}</f>\n");
            JObject result = TestEnv.Call("validate", new JObject { ["model_path"] = model, ["checks"] = new JArray("syntax") });
            Assert.False((bool)result["valid"]);
            // The two problems appear in the order the formulas occur in the model.
            Assert.Equal(new[] { "The function IF has the wrong number of arguments.", "The function ROUND has the wrong number of arguments." },
                result["problems"].Select(p => (string)p["message"]));
        }

        [Fact]
        public void OutlineAndGetItemsShowTheModelsItems()
        {
            JObject outline = TestEnv.Call("outline", new JObject { ["model_path"] = ModelA });
            // Duration 4 comes from the DURATION line of the Solar model.
            Assert.Equal(4, (int)outline["model"]["duration"]);
            // Sections are gathered across all sheets and matched by their dotted path.
            JToken revenue = outline["sheets"].SelectMany(s => s["sections"]).Single(s => (string)s["path"] == "Ops.Revenue");
            Assert.Equal(new[] { "Energy yield", "Revenue" }, revenue["items"].Select(i => (string)i["name"]));
            JToken report = outline["reports"].Single();
            Assert.Equal("Summary", (string)report["section"]);
            // The h line gives a header marker and the parenthesised (Revenue) line gives a link
            // marker.
            Assert.Equal(new[] { "header", "link" }, report["lines"].Select(l => (string)l["marker"]));
            Assert.True((bool)report["lines"][1]["negated"]);

            JObject items = TestEnv.Call("get_items", new JObject { ["model_path"] = ModelA, ["names"] = new JArray("Revenue") });
            JToken item = items["items"].Single();
            // The equation is returned without its units, which come back separately as USD 000S.
            Assert.Equal("[Energy yield]*[Tariff]/1000", (string)item["equation"]);
            Assert.Equal("USD 000S", (string)item["units"]);
            Assert.Equal("Ops.Revenue", (string)item["section_path"]);
        }

        [Fact]
        public void TraceWalksThePrecedents()
        {
            // With ultimate and inputs_only set, the trace goes past Energy yield to the two
            // inputs behind Revenue.
            JObject json = TestEnv.Call("trace", new JObject { ["model_path"] = ModelA, ["name"] = "Revenue", ["ultimate"] = true, ["inputs_only"] = true, ["format"] = "text" });
            Assert.Contains("[Capacity]", (string)json["graph"]);
            Assert.Contains("[Tariff]", (string)json["graph"]);
        }

        [Fact]
        public void CompileAndGetValuesMatch()
        {
            string workbook = Path.Combine(TestEnv.Root, "a.xlsx");
            // Overwrite is set because a.xlsx can already exist under the test folder.
            JObject compiled = TestEnv.Call("compile", new JObject { ["model_path"] = ModelA, ["output_path"] = workbook, ["overwrite"] = true });
            Assert.True(File.Exists((string)compiled["workbook_path"]));
            // Revenue = 100 MW x 2190 h x 55 USD/MWh / 1000, a constant: one value.
            JObject values = TestEnv.Call("get_values", new JObject { ["model_path"] = ModelA, ["names"] = new JArray("Revenue") });
            // 100 × 2190 = 219000; 219000 × 55 = 12045000; divided by 1000 gives 12045.
            Assert.Equal(new[] { 12045.0 }, values["series"].Single()["values"].Select(v => (double)v));
        }

        [Fact]
        public void DiffComparesTwoRevisions()
        {
            // Only the Tariff line contains "= 55 ", so model B differs from A in that single
            // value.
            JObject result = TestEnv.Call("diff", new JObject { ["model_path_a"] = ModelA, ["model_path_b"] = TestEnv.Model("b.obx", Solar.Replace("= 55 ", "= 60 ")) });
            // Changes are grouped by section path, and Inputs holds exactly one change.
            JToken change = result["sections"].Single(s => (string)s["section_path"] == "Inputs")["changed"].Single();
            Assert.Equal("Tariff", (string)change["name"]);
            Assert.Equal("55", (string)change["before"]);
            Assert.Equal("60", (string)change["after"]);
        }

        [Fact]
        public void RunChecksWithoutChecks()
        {
            JObject checks = TestEnv.Call("run_checks", new JObject { ["model_path"] = ModelA });
            // A model with no checks still reports all_passed as true, with a warning that none
            // were found.
            Assert.True((bool)checks["all_passed"]);
            Assert.Contains("No checks found in this model.", checks["warnings"].Select(w => (string)w));
        }

        [Fact]
        public void EditModelChangesAFormulaAndTheFile()
        {
            string output = Path.Combine(TestEnv.Root, "edited.obx");
            // The changes text restates one input; the result is written to a separate file,
            // leaving ModelA unchanged.
            JObject result = TestEnv.Call("edit_model", new JObject
            {
                ["model_path"] = ModelA,
                ["changes"] = "<s>Inputs</s><i>[Tariff] = 60 {USD/MWh} constant</i>",
                ["output_path"] = output,
                ["overwrite"] = true
            });
            // The full result is shown as the failure message if saving did not happen.
            Assert.True((bool)result["saved"], result.ToString());
            // Only Tariff is listed, since Capacity, the other Inputs item, is not named in the
            // changes.
            Assert.Equal("Tariff", (string)result["item_changes"].Single()["name"]);
            Assert.Contains("[Tariff] = 60 {USD/MWh}", File.ReadAllText(output));
        }

        [Fact]
        public void ExportMarkupInlineAndToAFile()
        {
            JObject inline = TestEnv.Call("export_markup", new JObject { ["model_path"] = ModelA });
            string markup = (string)inline["markup"];
            // The exported markup puts a space before the closing f tag, even though the source
            // text had none there.
            Assert.Contains("<s>Ops.Revenue</s>\n<f> [Energy yield] = [Capacity]*2190 {MWh} </f>\n", markup);
            Assert.Contains("<i> [Tariff] = 55 {USD/MWh} constant</i>", markup);
            Assert.Contains("<s>Summary</s>\n<r>\n<h>Income</h>\n(Revenue)\n</r>", markup);

            string output = Path.Combine(TestEnv.Root, "export.obx");
            JObject written = TestEnv.Call("export_markup", new JObject { ["model_path"] = ModelA, ["output_path"] = output, ["overwrite"] = true });
            // With output_path given, the markup is written to the file and left out of the
            // result.
            Assert.Null(written["markup"]);
            // The file holds exactly the text that the inline export returned.
            Assert.Equal(markup, File.ReadAllText(output));
        }

        [Fact]
        public void LibraryAddThenSearch()
        {
            // The library root points into the temporary test folder, and writes are enabled there
            // by TestEnv.
            JObject added = TestEnv.Call("library_add", new JObject
            {
                ["category"] = "Reviews",
                ["title"] = "Solar PV review!",
                ["files"] = new JArray(ModelA),
                ["metadata"] = new JObject { ["sector"] = "renewables" }
            });
            // The model file is copied into the entry's folder under its own name.
            Assert.True(File.Exists(Path.Combine((string)added["path"], "a.obx")));

            // Both the category and the query are given in a different case from what was stored,
            // and the query matches the sector metadata value.
            JObject found = TestEnv.Call("library_search", new JObject { ["category"] = "reviews", ["query"] = "RENEWABLES" });
            Assert.Equal("Solar PV review!", (string)found["results"].Single()["title"]);
            // The same query in another category finds nothing.
            Assert.Empty((JArray)TestEnv.Call("library_search", new JObject { ["category"] = "edits", ["query"] = "renewables" })["results"]);
        }
    }
}
