/*
 * Serves JSON-RPC 2.0 for the Model Context Protocol over any line transport: Run reads one
 * message per line and hands it to ProcessRequest, which returns one compact response line or
 * null. ProcessRequest parses the message, separates notifications from requests, and dispatches
 * initialize, ping, tools/list and tools/call; tool lookup and execution go through the registry
 * given at construction. Failures become JSON-RPC error objects with the standard codes instead of
 * escaping, so one bad message does not stop the loop.
 */
using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BrateLix.Core.Tools;

namespace BrateLix.Core.Protocol
{
    /// <summary>
    /// The JSON-RPC 2.0 core of the Model Context Protocol: routes requests to the tool registry
    /// and shapes responses. Transport-independent (driven by a line stream).
    /// </summary>
    public sealed class JsonRpcServer
    {
        private readonly ToolRegistry _tools;

        public JsonRpcServer(ToolRegistry tools)
        {
            _tools = tools;
        }

        /// <summary>Reads messages line-by-line until end of input, writing any responses.</summary>
        public void Run(ILineTransport transport)
        {
            String line;
            // A null line means input has ended and the loop exits; blank lines are skipped and
            // messages without a response write nothing.
            while ((line = transport.ReadLine()) != null)
            {
                if (String.IsNullOrWhiteSpace(line))
                {
                    continue;
                }
                String response = ProcessRequest(line);
                if (response != null)
                {
                    transport.WriteLine(response);
                }
            }
        }

        /// <summary>
        /// Processes one JSON-RPC message. Returns the response line, or null if no response is due
        /// (a notification, or an unknown notification).
        /// </summary>
        public String ProcessRequest(String jsonLine)
        {
            if (String.IsNullOrWhiteSpace(jsonLine))
            {
                return null;
            }

            JObject message;
            try
            {
                // Any parse failure, including valid JSON that is not an object such as an array,
                // becomes -32700.
                message = JObject.Parse(jsonLine);
            }
            catch (Exception)
            {
                // Cannot tell whether it was a request or a notification, so the id is null.
                return BuildErrorResponse(JValue.CreateNull(), -32700, "Parse error");
            }

            Boolean hasId = false;
            JToken id = null;
            try
            {
                JToken idToken;
                // An id that is present but JSON null still counts as a request, and the reply
                // echoes that null id.
                hasId = message.TryGetValue("id", out idToken);
                id = hasId ? idToken : null;

                String method = message.Value<String>("method");
                // Methods under "notifications/" get no reply even if they carry an id; any other
                // message without an id is also treated as a notification.
                if (method != null && method.StartsWith("notifications/", StringComparison.Ordinal))
                {
                    return null; // Notifications never get responses.
                }
                if (!hasId)
                {
                    return null;
                }

                // Params that are absent or not an object become null, which the handlers accept.
                JObject paramsToken = message["params"] as JObject;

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
                        // A request with no method string lands here too, with nothing after the
                        // prefix.
                        return BuildErrorResponse(id, -32601, "Method not found: " + method);
                }
            }
            catch (Exception ex)
            {
                // hasId is already set by the time dispatch can throw, so handler failures become
                // -32603 replies.
                return hasId ? BuildErrorResponse(id, -32603, "Internal error: " + ex.Message) : null;
            }
        }

        /// <summary>
        /// Echoes the client's protocolVersion when it is in the supported list, e.g. "2025-06-18";
        /// an unknown or missing one gets the default instead of an error.
        /// </summary>
        private static JObject HandleInitialize(JObject paramsToken)
        {
            String requestedVersion = paramsToken != null ? paramsToken.Value<String>("protocolVersion") : null;
            String negotiatedVersion = McpConstants.DefaultProtocolVersion;
            if (!String.IsNullOrEmpty(requestedVersion))
            {
                foreach (String supported in McpConstants.SupportedProtocolVersions)
                {
                    if (String.Equals(supported, requestedVersion, StringComparison.Ordinal))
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
                    ["tools"] = new JObject { ["listChanged"] = false }
                },
                ["serverInfo"] = new JObject
                {
                    ["name"] = McpConstants.ServerName,
                    ["version"] = McpConstants.ServerVersion
                }
            };
        }

        private JObject HandleToolsList()
        {
            return new JObject { ["tools"] = _tools.ToMetadataArray() };
        }

        /// <summary>
        /// A missing or unknown tool name gives -32602; a tool that runs and reports failure still
        /// gets a success response with isError true, while exceptions become JSON-RPC errors.
        /// </summary>
        private String HandleToolsCall(JToken id, JObject paramsToken)
        {
            String name = paramsToken != null ? paramsToken.Value<String>("name") : null;
            Tool tool = null;
            if (!String.IsNullOrEmpty(name))
            {
                tool = _tools.GetByName(name);
            }
            if (tool == null)
            {
                return BuildErrorResponse(id, -32602, "Unknown tool: " + name);
            }

            // Missing or non-object arguments are passed as an empty object, so tools never
            // receive null.
            JObject arguments = paramsToken != null ? paramsToken["arguments"] as JObject : null;
            try
            {
                // The tool's JSON goes out as a text string inside content, not as a nested
                // object.
                ToolResult toolResult = tool.Execute(arguments ?? new JObject());
                JObject callResult = new JObject
                {
                    ["content"] = new JArray
                    {
                        new JObject { ["type"] = "text", ["text"] = toolResult.Json }
                    },
                    ["isError"] = toolResult.IsError
                };
                return BuildSuccessResponse(id, callResult);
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

        private static String BuildSuccessResponse(JToken id, JToken result)
        {
            JObject response = new JObject
            {
                ["jsonrpc"] = "2.0",
                ["id"] = id ?? JValue.CreateNull()
            };
            response["result"] = result;
            // Formatting.None keeps the reply on one line, which the newline-delimited transport
            // needs to keep messages apart.
            return response.ToString(Formatting.None);
        }

        private static String BuildErrorResponse(JToken id, int code, String message)
        {
            JObject response = new JObject
            {
                ["jsonrpc"] = "2.0",
                ["id"] = id ?? JValue.CreateNull()
            };
            response["error"] = new JObject
            {
                ["code"] = code,
                ["message"] = message
            };
            return response.ToString(Formatting.None);
        }
    }
}
