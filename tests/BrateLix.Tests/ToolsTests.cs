using System.IO;
using System.Linq;
using Newtonsoft.Json.Linq;
using Xunit;

namespace BrateLix.Tests
{
    /// <summary>
    /// Each tool once, through Program.BuildRegistry() as the server and the CLI build it, on the
    /// bundled engine (OPENBOX_ENGINE=mock) until 016's real engine builds.
    /// </summary>
    public class ToolsTests
    {
        private static readonly string ModelA = TestEnv.Model("a.obx");

        [Fact]
        public void ValidateFindsTheSeededProblem()
        {
            JObject result = TestEnv.Call("validate", new JObject { ["model_path"] = ModelA, ["checks"] = new JArray("references") });
            Assert.False((bool)result["valid"]);
            JToken problem = result["problems"].Single();
            Assert.Equal("Taxable income", (string)problem["item_name"]);
            Assert.Equal("Did you mean [Corporate income tax rate]?", (string)problem["suggestion"]);
        }

        [Fact]
        public void OutlineAndGetItemsShowTheModelsItems()
        {
            JObject outline = TestEnv.Call("outline", new JObject { ["model_path"] = ModelA, ["section"] = "Ops", ["depth"] = 1 });
            Assert.Equal(new[] { "Ops.Revenue", "Ops.Tax" },
                outline["sheets"].SelectMany(s => s["sections"]).Select(s => (string)s["path"]).ToArray());
            Assert.Empty((JArray)outline["reports"]);

            JObject items = TestEnv.Call("get_items", new JObject { ["model_path"] = ModelA, ["section"] = "Ops.Tax", ["limit"] = 1 });
            Assert.Equal(2, (int)items["total"]);
            Assert.Equal("Taxable income", (string)items["items"].Single()["name"]);

            JObject unknown = TestEnv.Call("get_items", new JObject { ["model_path"] = ModelA, ["names"] = new JArray("Tax payble") }, isError: true);
            Assert.Equal("Did you mean [Tax payable]?", (string)unknown["error"]["detail"]);
        }

        [Fact]
        public void GetValuesReadsARange()
        {
            JObject result = TestEnv.Call("get_values", new JObject { ["model_path"] = ModelA, ["names"] = new JArray("Senior debt amount"), ["periods"] = "1:2" });
            JToken series = result["series"].Single();
            Assert.Equal(new[] { "Q1", "Q2" }, series["periods"].Select(p => (string)p));
            Assert.Equal(new[] { 3.0, 3.01 }, series["values"].Select(v => (double)v));
        }

        [Fact]
        public void TraceWalksLevelsAndDrawsText()
        {
            JObject json = TestEnv.Call("trace", new JObject { ["model_path"] = ModelA, ["name"] = "Taxable income", ["depth"] = 1 });
            Assert.Equal(new[] { "Total revenue", "RCF interest due" }, json["levels"].Single().Select(i => (string)i["name"]));
            Assert.True((bool)json["truncated"]);
            Assert.Equal(new[] { "Total revenue", "RCF interest due" }, json["frontier"].Select(n => (string)n));

            JObject text = TestEnv.Call("trace", new JObject { ["model_path"] = ModelA, ["name"] = "Taxable income", ["ultimate"] = true, ["inputs_only"] = true, ["format"] = "text" });
            string graph = (string)text["graph"];
            Assert.StartsWith("PRECEDENTS of [Taxable income]: 5 item(s), inputs\n", graph);
            Assert.Contains("  [Senior debt amount] (input)\n", graph);
        }

        [Fact]
        public void DiffComparesTwoRevisions()
        {
            JObject result = TestEnv.Call("diff", new JObject { ["model_path_a"] = ModelA, ["model_path_b"] = TestEnv.Model("b.obx") });
            JToken rcf = result["sections"].Single(s => (string)s["section_path"] == "RCF");
            JToken change = rcf["changed"].Single();
            Assert.Equal("RCF repayment", (string)change["name"]);
            Assert.Equal("MAX(0,[Total revenue]*0.5)", (string)change["after"]);
        }

        [Fact]
        public void RunChecksAndCompile()
        {
            JObject checks = TestEnv.Call("run_checks", new JObject { ["model_path"] = ModelA, ["extra_names"] = new JArray("Senior debt amount") });
            Assert.True((bool)checks["all_passed"]);
            Assert.Equal("Balance sheet check", (string)checks["checks"].Single()["name"]);
            Assert.True((bool)checks["alerts"].Single()["triggered"]);

            JObject compiled = TestEnv.Call("compile", new JObject { ["model_path"] = ModelA });
            Assert.Equal(Path.ChangeExtension(ModelA, ".xlsx"), (string)compiled["workbook_path"]);
            File.WriteAllText(Path.ChangeExtension(ModelA, ".xlsx"), "");
            JObject exists = TestEnv.Call("compile", new JObject { ["model_path"] = ModelA }, isError: true);
            Assert.Equal("compile_failed", (string)exists["error"]["code"]);
        }

        [Fact]
        public void EditModelChangesAFormula()
        {
            string output = Path.Combine(TestEnv.Root, "edited.obx");
            JObject result = TestEnv.Call("edit_model", new JObject
            {
                ["model_path"] = ModelA,
                ["changes"] = "<s>Solar PV</s><f>[Capacity] = 120 {MW}</f>",
                ["rename"] = new JObject { ["Tax payable"] = "Tax due" },
                ["output_path"] = output
            });
            Assert.True((bool)result["saved"]);
            Assert.Equal(new[] { "changed", "renamed" }, result["item_changes"].Select(c => (string)c["change"]));
            Assert.Equal("<f>[Capacity] = 120 {MW}</f>", (string)result["item_changes"][0]["after"]);

            Assert.Throws<BrateLix.Core.Tools.ToolArgumentException>(() => TestEnv.Registry().GetByName("edit_model")
                .Execute(new JObject { ["model_path"] = ModelA, ["changes"] = "x", ["output_path"] = Path.Combine(TestEnv.Root, "edited.xlsx") }));
        }

        [Fact]
        public void ExportMarkupInlineAndToAFile()
        {
            JObject inline = TestEnv.Call("export_markup", new JObject { ["model_path"] = ModelA });
            Assert.Equal("<s>Solar PV</s><f>[Capacity] = 100 {MW}</f>", (string)inline["markup"]);

            string output = Path.Combine(TestEnv.Root, "export.obx");
            JObject written = TestEnv.Call("export_markup", new JObject { ["model_path"] = ModelA, ["output_path"] = output, ["overwrite"] = true });
            Assert.Null(written["markup"]);
            Assert.Equal((string)inline["markup"], File.ReadAllText(output));
        }

        [Fact]
        public void LibraryAddThenSearch()
        {
            JObject added = TestEnv.Call("library_add", new JObject
            {
                ["category"] = "Reviews",
                ["title"] = "Solar PV review!",
                ["files"] = new JArray(ModelA),
                ["metadata"] = new JObject { ["sector"] = "renewables" }
            });
            Assert.True(File.Exists(Path.Combine((string)added["path"], "a.obx")));

            JObject found = TestEnv.Call("library_search", new JObject { ["category"] = "reviews", ["query"] = "RENEWABLES" });
            Assert.Equal("Solar PV review!", (string)found["results"].Single()["title"]);
            Assert.Empty((JArray)TestEnv.Call("library_search", new JObject { ["category"] = "edits", ["query"] = "renewables" })["results"]);
        }
    }
}
