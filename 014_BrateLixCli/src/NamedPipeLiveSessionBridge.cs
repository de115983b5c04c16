/*
 * Sends one live-session request over a local named pipe and collects the peer's replies into a
 * LiveSessionResult. Send connects, performs the handshake, then calls a fixed sequence of tools;
 * each call writes one request line and reads exactly one response line. Pipe and protocol
 * failures are returned inside the result rather than thrown. A connect failure yields Connected
 * false, while an error mid-exchange keeps Connected true, sets Error and keeps the messages
 * gathered so far. Request ids come from a counter on the instance that keeps rising across Send
 * calls.
 */
using System;
using System.IO;
using System.IO.Pipes;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BrateLix.Core.Abstractions;

namespace BrateLix.Cli
{
    /// <summary>
    /// Client side of the Excel add-in's named pipe: a tiny newline-delimited JSON-RPC exchange
    /// reusing the MCP dialect — initialize, then the tool calls. The pipe is connected, written,
    /// read and disposed per invocation.
    /// </summary>
    internal sealed class NamedPipeLiveSessionBridge : ILiveSessionBridge
    {
        private readonly string _pipeName;
        private readonly int _connectTimeoutMs;
        /// <summary>
        /// Not reset between Send calls; each request on this instance gets the next id, starting
        /// at 1.
        /// </summary>
        private int _nextId;

        internal NamedPipeLiveSessionBridge(string pipeName = "BrateLix", int connectTimeoutMs = 3000)
        {
            _pipeName = pipeName;
            _connectTimeoutMs = connectTimeoutMs;
            _nextId = 1;
        }

        public LiveSessionResult Send(LiveSessionRequest request)
        {
            if (request == null)
            {
                throw new ArgumentNullException("request");
            }

            NamedPipeClientStream pipe = null;
            try
            {
                // "." names the local machine. Connect waits at most the configured timeout and
                // throws TimeoutException if no server appears.
                pipe = new NamedPipeClientStream(".", _pipeName, PipeDirection.InOut);
                pipe.Connect(_connectTimeoutMs);
            }
            catch (TimeoutException ex)
            {
                // The constructor can throw before pipe is assigned, so ConnectFailure accepts a
                // null pipe.
                return ConnectFailure(pipe, ex);
            }
            catch (IOException ex)
            {
                return ConnectFailure(pipe, ex);
            }
            catch (UnauthorizedAccessException ex)
            {
                return ConnectFailure(pipe, ex);
            }

            using (pipe)
            using (var reader = new StreamReader(pipe))
            using (var writer = new StreamWriter(pipe) { AutoFlush = true })
            {
                var result = new LiveSessionResult { Connected = true };
                try
                {
                    // initialize + the initialized notification (no response comes for a notification).
                    SendRequest(writer, "initialize", new JObject());
                    // The initialize reply is read and discarded, only to keep request and
                    // response lines in step.
                    ReadLineOrThrow(reader);
                    SendNotification(writer, "notifications/initialized");

                    // Replace selects new_model; otherwise the text is sent to update_model. In
                    // both cases the text goes in the "scope" argument.
                    var loadTool = request.Replace ? "new_model" : "update_model";
                    result.LoadMessage = CallTool(writer, reader, loadTool, new JObject { ["scope"] = request.ObxText });
                    result.FocusMessage = CallTool(writer, reader, "focus_tree", new JObject());

                    if (request.RenderPreview)
                    {
                        // Without a preview, PreviewMessage stays unset and the issues call
                        // follows directly.
                        result.PreviewMessage = CallTool(writer, reader, "preview_model", new JObject());
                    }
                    result.IssuesMessage = CallTool(writer, reader, "current_issues", new JObject());
                    return result;
                }
                catch (IOException ex)
                {
                    // A closed pipe arrives here through ReadLineOrThrow, so the result keeps
                    // every message read before the failure.
                    result.Error = ex.Message;
                    return result;
                }
                catch (ObjectDisposedException ex)
                {
                    result.Error = ex.Message;
                    return result;
                }
                catch (JsonException ex)
                {
                    result.Error = ex.Message;
                    return result;
                }
            }
        }

        private LiveSessionResult ConnectFailure(IDisposable pipe, Exception ex)
        {
            if (pipe != null)
            {
                pipe.Dispose();
            }
            return new LiveSessionResult
            {
                Connected = false,
                Error = "could not connect to pipe '" + _pipeName + "' (" + ex.Message + ") — is Excel running with the Openbox add-in and EnableMCPServer on?"
            };
        }

        // One tools/call round-trip. A JSON-RPC error comes back as {"error":...}; otherwise the
        // text of the first content item is returned.
        private string CallTool(StreamWriter writer, StreamReader reader, string toolName, JObject arguments)
        {
            // Each call writes one line and then reads the next line as its response, so responses
            // must arrive in request order.
            var parameters = new JObject { ["name"] = toolName, ["arguments"] = arguments };
            SendRequest(writer, "tools/call", parameters);
            var line = ReadLineOrThrow(reader);
            var response = JObject.Parse(line);

            var rpcError = response["error"] as JObject;
            if (rpcError != null)
            {
                // A JSON-RPC error's message is returned as this step's message text, in the same
                // field a success would fill.
                return rpcError.Value<string>("message");
            }
            var resultObj = response["result"] as JObject;
            var content = resultObj != null ? resultObj["content"] as JArray : null;
            if (content != null && content.Count > 0 && content[0] is JObject first)
            {
                return first.Value<string>("text");
            }
            // Null when the result has no content array, or its first item is not an object.
            return null;
        }

        private void SendRequest(StreamWriter writer, string method, JObject parameters)
        {
            var request = new JObject
            {
                ["jsonrpc"] = "2.0",
                ["id"] = _nextId++,
                ["method"] = method,
                ["params"] = parameters
            };
            writer.WriteLine(request.ToString(Formatting.None));
        }

        private static void SendNotification(StreamWriter writer, string method)
        {
            // Has no id, as a notification, so no response line is read for it.
            var notification = new JObject { ["jsonrpc"] = "2.0", ["method"] = method };
            writer.WriteLine(notification.ToString(Formatting.None));
        }

        private static string ReadLineOrThrow(StreamReader reader)
        {
            // ReadLine returns null at end of stream. This turns it into an IOException, which
            // Send records as Error.
            var line = reader.ReadLine();
            if (line == null)
            {
                throw new IOException("live session closed the connection");
            }
            return line;
        }
    }
}
