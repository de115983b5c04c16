using System;
using System.IO;
using System.IO.Pipes;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ModelMaker
{
    /// <summary>
    /// What the running program does for each call that arrives over the live-session pipe. Each
    /// method returns the text the caller is shown: a load that fails starts with "Error", and a
    /// rendered preview starts with "Preview rendered"; with no open model a load answers "There is no current model".
    /// </summary>
    public interface ILiveSessionTarget
    {
        /// <summary>Replaces the current model with the OBX text (new_model).</summary>
        string NewModel(string obxText);

        /// <summary>Merges the OBX text into the current model (update_model).</summary>
        string UpdateModel(string obxText);

        string FocusTree();

        string PreviewModel();

        string CurrentIssues();
    }

    /// <summary>
    /// The serving end of the live-session named pipe (OPENBOX_LIVE_PIPE, default "BrateLix") that
    /// bratelix's open_in_openbox talks to: newline-delimited JSON-RPC in the MCP dialect, one
    /// message a line. It answers initialize, ignores notifications, and runs tools/call for
    /// new_model, update_model (the OBX text in the "scope" argument), focus_tree, preview_model and
    /// current_issues against the running program. One client at a time; each connection is served
    /// until the client closes it. The program (AppContainer.RunCore) serves its LiveSessionTarget while
    /// the main window runs, when the option EnableMCPServer is on.
    /// </summary>
    public sealed class LiveSessionPipeServer : IDisposable
    {
        public const string DefaultPipeName = "BrateLix";
        public const string PipeNameVariable = "OPENBOX_LIVE_PIPE";

        private readonly ILiveSessionTarget _target;
        private readonly string _pipeName;
        private volatile bool _stopping;
        private Thread _thread;

        /// <summary>A null or empty pipe name falls back to OPENBOX_LIVE_PIPE, then to "BrateLix".</summary>
        public LiveSessionPipeServer(ILiveSessionTarget target, string pipeName = null)
        {
            if (target == null) throw new ArgumentNullException("target");
            _target = target;
            if (string.IsNullOrEmpty(pipeName)) pipeName = Environment.GetEnvironmentVariable(PipeNameVariable);
            _pipeName = string.IsNullOrEmpty(pipeName) ? DefaultPipeName : pipeName;
        }

        public string PipeName
        {
            get { return _pipeName; }
        }

        /// <summary>Starts serving on a background thread.</summary>
        public void Start()
        {
            if (_thread != null) return;
            _thread = new Thread(Listen) { IsBackground = true, Name = "Live session pipe " + _pipeName };
            _thread.Start();
        }

        private NamedPipeServerStream NewInstance()
        {
            return new NamedPipeServerStream(_pipeName, PipeDirection.InOut,
                NamedPipeServerStream.MaxAllowedServerInstances, PipeTransmissionMode.Byte);
        }

        private void Listen()
        {
            NamedPipeServerStream next = null;
            try
            {
                next = NewInstance();
                while (true)
                {
                    NamedPipeServerStream pipe = next;
                    next = null;
                    pipe.WaitForConnection();
                    if (_stopping)
                    {
                        pipe.Dispose();
                        return;
                    }
                    // The next instance listens before this one is served, so a caller that comes
                    // meanwhile waits instead of finding no pipe.
                    next = NewInstance();
                    try
                    {
                        using (var reader = new StreamReader(pipe))
                        using (var writer = new StreamWriter(pipe) { AutoFlush = true })
                            Serve(reader, writer);
                    }
                    catch (IOException)
                    {
                        // A client that goes away mid-exchange ends only its own connection.
                    }
                    finally
                    {
                        pipe.Dispose();
                    }
                }
            }
            catch (IOException)
            {
                // The pipe name is taken or the pipe was closed under us: nothing more to serve.
            }
            catch (ObjectDisposedException)
            {
            }
            finally
            {
                if (next != null) next.Dispose();
            }
        }

        /// <summary>Answers each line until the client closes the connection.</summary>
        public void Serve(TextReader reader, TextWriter writer)
        {
            string line;
            while ((line = reader.ReadLine()) != null)
            {
                if (string.IsNullOrWhiteSpace(line)) continue;
                string response = Answer(line);
                if (response != null) writer.WriteLine(response);
            }
        }

        /// <summary>The response line for one message, or null for a notification.</summary>
        public string Answer(string line)
        {
            JObject message;
            try
            {
                message = JObject.Parse(line);
            }
            catch (JsonException)
            {
                return Error(JValue.CreateNull(), -32700, "Parse error");
            }

            JToken id;
            string method = message.Value<string>("method");
            if (!message.TryGetValue("id", out id) || (method != null && method.StartsWith("notifications/", StringComparison.Ordinal)))
                return null;

            var parameters = message["params"] as JObject ?? new JObject();
            switch (method)
            {
                case "initialize":
                    return Result(id, new JObject
                    {
                        ["protocolVersion"] = parameters.Value<string>("protocolVersion") ?? "2024-11-05",
                        ["capabilities"] = new JObject { ["tools"] = new JObject() },
                        ["serverInfo"] = new JObject { ["name"] = "ModelMaker", ["version"] = typeof(LiveSessionPipeServer).Assembly.GetName().Version.ToString() }
                    });
                case "ping":
                    return Result(id, new JObject());
                case "tools/call":
                    return Result(id, CallTool(parameters.Value<string>("name"), parameters["arguments"] as JObject ?? new JObject()));
                default:
                    return Error(id, -32601, "Method not found: " + method);
            }
        }

        private JObject CallTool(string name, JObject arguments)
        {
            string text;
            bool isError = false;
            try
            {
                switch (name)
                {
                    case "new_model":
                        text = _target.NewModel(arguments.Value<string>("scope") ?? string.Empty);
                        break;
                    case "update_model":
                        text = _target.UpdateModel(arguments.Value<string>("scope") ?? string.Empty);
                        break;
                    case "focus_tree":
                        text = _target.FocusTree();
                        break;
                    case "preview_model":
                        text = _target.PreviewModel();
                        break;
                    case "current_issues":
                        text = _target.CurrentIssues();
                        break;
                    default:
                        text = "Unknown tool: " + name;
                        isError = true;
                        break;
                }
            }
            catch (Exception ex)
            {
                // The caller reads a load that starts with "Error" as failed.
                text = "Error: " + ex.Message;
                isError = true;
            }
            return new JObject
            {
                ["content"] = new JArray { new JObject { ["type"] = "text", ["text"] = text } },
                ["isError"] = isError
            };
        }

        private static string Result(JToken id, JToken result)
        {
            return new JObject { ["jsonrpc"] = "2.0", ["id"] = id, ["result"] = result }.ToString(Formatting.None);
        }

        private static string Error(JToken id, int code, string message)
        {
            return new JObject
            {
                ["jsonrpc"] = "2.0",
                ["id"] = id,
                ["error"] = new JObject { ["code"] = code, ["message"] = message }
            }.ToString(Formatting.None);
        }

        /// <summary>Stops serving: a connection of its own wakes the waiting listener, which then ends.</summary>
        public void Dispose()
        {
            if (_thread == null || _stopping) return;
            _stopping = true;
            try
            {
                using (var wake = new NamedPipeClientStream(".", _pipeName, PipeDirection.InOut))
                    wake.Connect(1000);
            }
            catch (Exception ex) when (ex is IOException || ex is TimeoutException)
            {
            }
            _thread.Join(2000);
        }
    }
}
