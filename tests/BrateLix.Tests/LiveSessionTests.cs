/*
 * Drives the open_in_openbox tool and the pipe server's JSON-RPC answers against a MainScreen made
 * without running its constructor and given a project loaded from the Solar model text. The first
 * test installs that screen as MainScreen.Instance, starts a LiveSessionPipeServer on the pipe
 * name TestEnv put in the environment, calls the tool through the CLI registry and checks the
 * merged equation on the screen's project. Instance is cleared afterwards, so the other tests run
 * with no open model. The protocol test calls Answer directly without starting the server, and the
 * last test calls the tool with no server listening at all.
 */
using System;
using System.Linq;
using System.Runtime.Serialization;
using BrateLix.Engine;
using Commands;
using Newtonsoft.Json.Linq;
using ModelMaker;
using Xunit;

namespace BrateLix.Tests
{
    /// <summary>
    /// open_in_openbox through the CLI's pipe bridge to the desktop program's serving end (010's
    /// LiveSessionPipeServer and the program's LiveSessionTarget). MainScreen holds a WPF host (no WPF under
    /// Mono), so the open model's screen is taken without its controls and given the project, and only what
    /// runs without the window is asked for: a merge (update_model), no preview.
    /// </summary>
    public class LiveSessionTests
    {
        [Fact]
        public void OpenInOpenboxMergesIntoTheOpenModel()
        {
            // GetUninitializedObject allocates the screen without running any constructor, so none
            // of its window fields are set up; only Project is filled in below.
            var screen = (MainScreen)FormatterServices.GetUninitializedObject(typeof(MainScreen));
            // Keeps the garbage collector from finalizing an object whose constructor never ran.
            GC.SuppressFinalize(screen);
            screen.Project = RoundTrip.LoadProject(TestEnv.Model("live.obx", ToolsTests.Solar));
            // The serving end finds the open model through this static, so it must be set before
            // the server answers; the finally block resets it even when an assertion fails.
            MainScreen.Instance = screen;
            try
            {
                using (var server = new LiveSessionPipeServer(new LiveSessionTarget()))
                {
                    // TestEnv's static constructor put this name in OPENBOX_LIVE_PIPE, so the
                    // check confirms that the tool call below reaches this server rather than
                    // another one.
                    Assert.Equal(TestEnv.PipeName, server.PipeName);
                    server.Start();

                    // The scope restates Revenue with /500 in place of the Solar model's /1000;
                    // replace false asks for a merge, and preview false means no rendering is
                    // attempted.
                    JObject result = TestEnv.Call("open_in_openbox", new JObject { ["scope"] = "<s>Ops.Revenue</s><f> [Revenue] = [Energy yield]*[Tariff]/500 {USD 000S}</f>", ["replace"] = false, ["preview"] = false });
                    Assert.True((bool)result["loaded"]);
                    Assert.False((bool)result["preview_rendered"]);
                    Assert.Equal("There is no model window to focus", (string)result["focus_message"]);
                    Assert.Contains("Energy yield: Units should be MW, but they are MWh", (string)result["issues"]);
                    // The merge is read back from the same project object the test installed, with
                    // Revenue's local equation now carrying /500.
                    Assert.Equal("[Energy yield]*[Tariff]/500", screen.Project.EquationNodes().Single(n => n.Name == "Revenue").EquationLocal);

                    // A second connection is served too: text the engine cannot read changes nothing.
                    result = TestEnv.Call("open_in_openbox", new JObject { ["scope"] = "<f>[X] = 1</f>", ["replace"] = false }, isError: true);
                    // A failed load comes back as a tool error, and its message starts with this
                    // doubled prefix.
                    Assert.StartsWith("Error: error: ", (string)result["error"]["message"]);
                    Assert.DoesNotContain(screen.Project.EquationNodes(), n => n.Name == "X");
                }
            }
            finally
            {
                // Cleared so that later tests, which expect "There is no current model", see no
                // screen.
                MainScreen.Instance = null;
            }
        }

        [Fact]
        public void PasteScopeLeavesTheAlertSettingsAsTheyWere()
        {
            // Both flags are global, so their values are saved here and restored in the finally
            // block.
            bool alerts = UIGlobals.SuppressAlerts, autoFix = UIGlobals.SuppressAutoFix;
            // Forcing both flags to false first means the assertions below catch FromText leaving
            // either one switched on.
            UIGlobals.SuppressAlerts = false;
            UIGlobals.SuppressAutoFix = false;
            try
            {
                Assert.NotNull(PasteScopeCommand.FromText(ToolsTests.Solar));
                Assert.False(UIGlobals.SuppressAlerts);
                Assert.False(UIGlobals.SuppressAutoFix);
            }
            finally
            {
                UIGlobals.SuppressAlerts = alerts;
                UIGlobals.SuppressAutoFix = autoFix;
            }
        }

        [Fact]
        public void ServingEndAnswersTheProtocol()
        {
            // This server is never started; "unused" only names a pipe, and Answer is called
            // directly with raw JSON-RPC text.
            var server = new LiveSessionPipeServer(new LiveSessionTarget(), "unused");
            // A message without an id is a notification, so no reply is produced and Answer
            // returns null.
            Assert.Null(server.Answer("{\"jsonrpc\":\"2.0\",\"method\":\"notifications/initialized\"}"));
            // -32700 is the JSON-RPC parse-error code for text that is not valid JSON.
            Assert.Equal(-32700, (int)JObject.Parse(server.Answer("{oops"))["error"]["code"]);
            // -32601 is the JSON-RPC method-not-found code; the serving end does not answer
            // tools/list.
            Assert.Equal(-32601, (int)JObject.Parse(server.Answer("{\"jsonrpc\":\"2.0\",\"id\":1,\"method\":\"tools/list\"}"))["error"]["code"]);
            JObject unknown = JObject.Parse(server.Answer("{\"jsonrpc\":\"2.0\",\"id\":2,\"method\":\"tools/call\",\"params\":{\"name\":\"render_pdf\"}}"));
            // An unknown tool name is reported inside a normal result flagged isError, not as a
            // protocol error.
            Assert.True((bool)unknown["result"]["isError"]);
            Assert.StartsWith("Unknown tool", (string)unknown["result"]["content"][0]["text"]);
            // Without an open model the load is refused as the caller expects.
            JObject load = JObject.Parse(server.Answer("{\"jsonrpc\":\"2.0\",\"id\":3,\"method\":\"tools/call\",\"params\":{\"name\":\"update_model\",\"arguments\":{\"scope\":\"<f>[X] = 1</f>\"}}}"));
            Assert.Equal("There is no current model", (string)load["result"]["content"][0]["text"]);
        }

        [Fact]
        public void NoRunningProgramIsAnError()
        {
            // No server is listening in this test, so the tool returns the excel_unavailable error
            // code.
            JObject result = TestEnv.Call("open_in_openbox", new JObject { ["scope"] = "<f>[X] = 1</f>" }, isError: true);
            Assert.Equal("excel_unavailable", (string)result["error"]["code"]);
        }
    }
}
