/*
 * Feeds single JSON-RPC lines to JsonRpcServer.ProcessRequest and checks the replies: the
 * initialize handshake, the tool list, a tool call, a notification and the standard error codes.
 * Each Send builds a new server over TestEnv.Registry(), so every request is handled by a fresh
 * server.
 */
using Newtonsoft.Json.Linq;
using BrateLix.Core.Protocol;
using Xunit;

namespace BrateLix.Tests
{
    public class JsonRpcServerTests
    {
        private static JObject Send(string line)
        {
            return JObject.Parse(new JsonRpcServer(TestEnv.Registry()).ProcessRequest(line));
        }

        [Fact]
        public void InitializeListAndCall()
        {
            JObject init = Send("{\"jsonrpc\":\"2.0\",\"id\":1,\"method\":\"initialize\",\"params\":{\"protocolVersion\":\"2024-11-05\"}}");
            Assert.Equal("2024-11-05", (string)init["result"]["protocolVersion"]);
            Assert.Equal("bratelix", (string)init["result"]["serverInfo"]["name"]);

            JArray tools = (JArray)Send("{\"jsonrpc\":\"2.0\",\"id\":2,\"method\":\"tools/list\"}")["result"]["tools"];
            Assert.Equal(13, tools.Count);
            Assert.Contains(tools, t => (string)t["name"] == "open_in_openbox");

            // Backslashes in the path are doubled so that the JSON string decodes back to the same
            // path.
            string model = TestEnv.Model("rpc.obx").Replace("\\", "\\\\");
            JObject call = Send("{\"jsonrpc\":\"2.0\",\"id\":3,\"method\":\"tools/call\",\"params\":{\"name\":\"validate\",\"arguments\":{\"model_path\":\"" + model + "\"}}}");
            Assert.False((bool)call["result"]["isError"]);
            Assert.NotNull(JObject.Parse((string)call["result"]["content"][0]["text"])["valid"]);

            // A notification has no id, so the server returns null and sends no reply.
            Assert.Null(new JsonRpcServer(TestEnv.Registry()).ProcessRequest("{\"jsonrpc\":\"2.0\",\"method\":\"notifications/initialized\"}"));
        }

        [Fact]
        public void ToolErrorIsAResult()
        {
            JObject call = Send("{\"jsonrpc\":\"2.0\",\"id\":4,\"method\":\"tools/call\",\"params\":{\"name\":\"outline\",\"arguments\":{\"model_path\":\"missing.obx\"}}}");
            // A failing tool is reported inside a normal result with isError set and its error
            // JSON in the content text, not as a JSON-RPC error.
            Assert.True((bool)call["result"]["isError"]);
            Assert.Equal("file_not_found", (string)JObject.Parse((string)call["result"]["content"][0]["text"])["error"]["code"]);
        }

        [Theory]
        [InlineData("{not json", -32700)]
        [InlineData("{\"jsonrpc\":\"2.0\",\"id\":5,\"method\":\"resources/list\"}", -32601)]
        [InlineData("{\"jsonrpc\":\"2.0\",\"id\":6,\"method\":\"tools/call\",\"params\":{\"name\":\"no_such_tool\"}}", -32602)]
        [InlineData("{\"jsonrpc\":\"2.0\",\"id\":7,\"method\":\"tools/call\",\"params\":{\"name\":\"validate\",\"arguments\":{}}}", -32602)]
        public void ProtocolErrors(string line, int code)
        {
            // The JSON-RPC codes are -32700 for unparsable text, -32601 for an unknown method, and
            // -32602 for an unknown tool or missing arguments.
            Assert.Equal(code, (int)Send(line)["error"]["code"]);
        }
    }
}
