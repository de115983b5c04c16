using System.Collections.Generic;
using Newtonsoft.Json.Linq;
using ModelMaker;
using Xunit;

namespace BrateLix.Tests
{
    /// <summary>
    /// open_in_openbox through the CLI's pipe bridge to the desktop program's serving end
    /// (010's LiveSessionPipeServer). The desktop window cannot run here, so the serving end is
    /// handed a target that answers as the program does and keeps what reached it.
    /// </summary>
    public class LiveSessionTests
    {
        private sealed class Desktop : ILiveSessionTarget
        {
            public readonly List<string> Calls = new List<string>();

            public string NewModel(string obxText) { Calls.Add("new:" + obxText); return "Model loaded"; }
            public string UpdateModel(string obxText) { Calls.Add("update:" + obxText); return "Model updated"; }
            public string FocusTree() { Calls.Add("focus"); return "Tree focused"; }
            public string PreviewModel() { Calls.Add("preview"); return "Preview rendered (2 sheets)"; }
            public string CurrentIssues() { return "1 issue: [Tax rate] is not defined"; }
        }

        [Fact]
        public void OpenInOpenboxLoadsTheModelIntoTheRunningProgram()
        {
            var desktop = new Desktop();
            string model = TestEnv.Model("live.obx");
            using (var server = new LiveSessionPipeServer(desktop))
            {
                Assert.Equal(TestEnv.PipeName, server.PipeName);
                server.Start();

                JObject result = TestEnv.Call("open_in_openbox", new JObject { ["model_path"] = model });
                Assert.True((bool)result["loaded"]);
                Assert.True((bool)result["preview_rendered"]);
                Assert.Equal("1 issue: [Tax rate] is not defined", (string)result["issues"]);
                Assert.Equal(new[] { "new:<s>Solar PV</s><f>[Capacity] = 100 {MW}</f>", "focus", "preview" }, desktop.Calls);

                // A second connection is served too: a merge without a preview.
                result = TestEnv.Call("open_in_openbox", new JObject { ["scope"] = "<f>[X] = 1</f>", ["replace"] = false, ["preview"] = false });
                Assert.False((bool)result["preview_rendered"]);
                Assert.Equal("update:<f>[X] = 1</f>", desktop.Calls[3]);
            }
        }

        [Fact]
        public void ServingEndAnswersTheProtocol()
        {
            var server = new LiveSessionPipeServer(new Desktop(), "unused");
            Assert.Null(server.Answer("{\"jsonrpc\":\"2.0\",\"method\":\"notifications/initialized\"}"));
            Assert.Equal(-32700, (int)JObject.Parse(server.Answer("{oops"))["error"]["code"]);
            Assert.Equal(-32601, (int)JObject.Parse(server.Answer("{\"jsonrpc\":\"2.0\",\"id\":1,\"method\":\"tools/list\"}"))["error"]["code"]);
            JObject unknown = JObject.Parse(server.Answer("{\"jsonrpc\":\"2.0\",\"id\":2,\"method\":\"tools/call\",\"params\":{\"name\":\"render_pdf\"}}"));
            Assert.True((bool)unknown["result"]["isError"]);
            Assert.StartsWith("Unknown tool", (string)unknown["result"]["content"][0]["text"]);
        }

        [Fact]
        public void NoRunningProgramIsAnError()
        {
            JObject result = TestEnv.Call("open_in_openbox", new JObject { ["scope"] = "<f>[X] = 1</f>" }, isError: true);
            Assert.Equal("excel_unavailable", (string)result["error"]["code"]);
        }
    }
}
