using System;
using Newtonsoft.Json.Linq;
using BrateLix.Core.Tools;

namespace BrateLix.Core.Protocol
{
    /// <summary>
    /// JSON-RPC 2.0 dispatcher for the MCP stdio transport. Protocol-level errors use the standard
    /// code space: -32700 for unparseable input, -32602 for invalid params or an unknown tool,
    /// -32601 for an unknown method, and -32603 for an unexpected server failure while handling a
    /// known method. Per the MCP specification, tool execution failures are NOT protocol errors:
    /// they are returned inside a tools/call result with isError set to true.
    /// </summary>
    public sealed class JsonRpcServer
    {
        private readonly ToolRegistry _tools;

        /// <param name="tools">Supplies the MCP tool metadata list and resolves tools by name.</param>
        public JsonRpcServer(ToolRegistry tools)
        {
            _tools = tools;
        }

        /// <summary>Pumps the transport until its reader is exhausted, writing one response line per request.</summary>
        /// <param name="transport">Line transport used as the I/O boundary.</param>
        public void Run(ILineTransport transport)
        {
            string line;
            while ((line = transport.ReadLine()) != null)
            {
                // Blank lines are skipped so stray newlines from the client never produce a
                // response.
                if (string.IsNullOrWhiteSpace(line))
                {
                    continue;
                }

                string response = ProcessRequest(line);
                if (response != null)
                {
                    transport.WriteLine(response);
                }
            }
        }

        /// <summary>
        /// Dispatches one JSON-RPC request and returns the serialized response, or null when no
        /// response should be written (a JSON-RPC notification, i.e. no id member in the request).
        /// Never throws; every failure mode maps to a JSON-RPC error response instead.
        /// </summary>
        /// <param name="jsonLine">Raw request text for exactly one JSON-RPC message.</param>
        public string ProcessRequest(string jsonLine)
        {
            if (string.IsNullOrWhiteSpace(jsonLine))
            {
                return null;
            }

            JObject request;
            try
            {
                request = JObject.Parse(jsonLine);
            }
            catch (Exception)
            {
                // The id cannot be known from unparseable input, so JSON-RPC requires a null id
                // here.
                return BuildErrorResponse(JValue.CreateNull(), -32700, "Parse error");
            }

            bool hasId = false;
            JToken id = null;

            try
            {
                // Presence matters, not value: "id": null still counts as a request and gets a
                // response echoing null.
                hasId = request.TryGetValue("id", out JToken rawId);
                id = hasId ? rawId : null;
                string method = request.Value<string>("method");

                // Anything under notifications/ gets no reply even if it carries an id.
                if (method != null
                    && method.StartsWith("notifications/", StringComparison.Ordinal))
                {
                    return null;
                }

                // A message without an id is a notification; any other method without one is
                // dropped silently, including unknown methods.
                if (!hasId)
                {
                    return null;
                }

                // Non-object params (e.g. an array) are treated as absent.
                JObject paramsToken = request["params"] as JObject;

                switch (method)
                {
                    case "initialize":
                        return BuildSuccessResponse(id, HandleInitialize(paramsToken));
                    case "ping":
                        return BuildSuccessResponse(id, new JObject());
                    case "tools/list":
                        return BuildSuccessResponse(id, HandleToolsList());
                    case "tools/call":
                        return HandleToolsCall(id, paramsToken);
                    default:
                        return BuildErrorResponse(id, -32601, "Method not found: " + method);
                }
            }
            catch (Exception ex)
            {
                // Failures on a notification still produce no output, keeping stdout limited to
                // replies the client expects.
                if (hasId)
                {
                    return BuildErrorResponse(id, -32603, "Internal error: " + ex.Message);
                }

                return null;
            }
        }

        /// <summary>
        /// Negotiates the protocol revision: when the client's requested version is one this server
        /// supports it is echoed back unchanged, otherwise the server's preferred revision is offered
        /// and the client decides whether it can work with that instead.
        /// </summary>
        private static JObject HandleInitialize(JObject paramsToken)
        {
            string requestedVersion = paramsToken != null
                ? paramsToken.Value<string>("protocolVersion")
                : null;

            // With no requested version or an unsupported one, the default is offered; the client
            // then decides whether to continue.
            string negotiatedVersion = McpConstants.DefaultProtocolVersion;
            if (!string.IsNullOrEmpty(requestedVersion))
            {
                foreach (string supported in McpConstants.SupportedProtocolVersions)
                {
                    if (string.Equals(supported, requestedVersion, StringComparison.Ordinal))
                    {
                        negotiatedVersion = requestedVersion;
                        break;
                    }
                }
            }

            return new JObject
            {
                ["protocolVersion"] = negotiatedVersion,
                ["capabilities"] = new JObject
                {
                    ["tools"] = new JObject
                    {
                        ["listChanged"] = false
                    }
                },
                ["serverInfo"] = new JObject
                {
                    ["name"] = McpConstants.ServerName,
                    ["version"] = McpConstants.ServerVersion
                }
            };
        }

        /// <summary>Projects the live tool registry into the MCP tools/list result shape.</summary>
        private JObject HandleToolsList()
        {
            return new JObject
            {
                ["tools"] = _tools.ToMetadataArray()
            };
        }

        /// <summary>
        /// Executes a named tool from the tools/call params. An unknown tool and argument failures
        /// surface as JSON-RPC params errors and unexpected failures as internal errors; the tool's
        /// own result, including tool-level errors, is returned inside a successful response body
        /// with isError set per MCP convention.
        /// </summary>
        private string HandleToolsCall(JToken id, JObject paramsToken)
        {
            string toolName = paramsToken != null
                ? paramsToken.Value<string>("name")
                : null;

            Tool tool = null;
            if (!string.IsNullOrEmpty(toolName))
            {
                tool = _tools.GetByName(toolName);
            }

            if (tool == null)
            {
                // An unknown or missing tool name is a params error (-32602), not a
                // method-not-found.
                return BuildErrorResponse(id, -32602, "Unknown tool: " + toolName);
            }

            JObject argsToken = paramsToken != null ? paramsToken["arguments"] as JObject : null;

            try
            {
                // Missing or non-object arguments become an empty object, so required-argument
                // checks in the tool report the problem.
                ToolResult result = tool.Execute(argsToken ?? new JObject());

                JObject responseBody = new JObject
                {
                    ["content"] = BuildContentArray(result),
                    ["isError"] = result.IsError
                };

                return BuildSuccessResponse(id, responseBody);
            }
            catch (ToolArgumentException ex)
            {
                return BuildErrorResponse(id, -32602, ex.Message);
            }
            catch (Exception ex)
            {
                return BuildErrorResponse(id, -32603, "Internal error: " + ex.Message);
            }
        }

        /// <summary>
        /// Maps a tool result to the <c>content</c> array carried in a tools/call result: a single
        /// text block holding the result's JSON.
        /// </summary>
        private static JArray BuildContentArray(ToolResult result)
        {
            return new JArray
            {
                new JObject
                {
                    // The tool's JSON travels as a string inside a text block, not as structured
                    // JSON.
                    ["type"] = "text",
                    ["text"] = result.Json
                }
            };
        }

        private static string BuildSuccessResponse(JToken id, JToken result)
        {
            JObject response = new JObject
            {
                ["jsonrpc"] = "2.0",
                ["id"] = id ?? JValue.CreateNull(),
                ["result"] = result
            };

            // Formatting.None keeps each response on a single line, which the line transport
            // depends on.
            return response.ToString(Newtonsoft.Json.Formatting.None);
        }

        private static string BuildErrorResponse(JToken id, int code, string message)
        {
            JObject error = new JObject
            {
                ["code"] = code,
                ["message"] = message
            };

            JObject response = new JObject
            {
                ["jsonrpc"] = "2.0",
                ["id"] = id ?? JValue.CreateNull(),
                ["error"] = error
            };

            return response.ToString(Newtonsoft.Json.Formatting.None);
        }
    }
}
