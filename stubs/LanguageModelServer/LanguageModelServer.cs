// Stand-in for the remote language-model services that Amy (001/023) and ComponentSuggester (002) call:
// the Anthropic messages API (POST /v1/messages, plain or streamed as server-sent events), OpenAI chat
// completions (POST /v1/chat/completions, plain or streamed) and OpenAI embeddings (POST /v1/embeddings).
// It is a small HTTP server on this machine. Each chat or messages request takes the next reply from the
// file of replies given to the run (replies separated by a line holding only "%%"); with no file, or once
// the file is used up, the reply is text derived from the request (what it received). Token counts are
// worked out from the text lengths (about four characters a token). Embeddings are derived from the words
// of the input (hashed word counts, normalised), so like texts get like vectors. A request without a key
// is refused as the real services refuse it.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace LanguageModelServer
{
    /// <summary>
    /// Accepts connections in listen and answers each on its own task in handle. handle logs the
    /// body and checks the path and key, then either answers embeddings at once or builds one chat
    /// reply and writes it whole or as a stream. Unlike the services, it applies no rate limit,
    /// model choice or max_tokens, so a reply is never cut short.
    /// </summary>
    public sealed class Server : IDisposable
    {
        public const string ReplySeparator = "%%";
        /// <summary>
        /// Every vector has this length, whatever model or dimensions the request names, whereas
        /// the real embedding models return their own, longer sizes.
        /// </summary>
        public const int EmbeddingLength = 256;

        private readonly HttpListener _listener = new HttpListener();
        private readonly Queue<string> _replies = new Queue<string>();
        private readonly object _lock = new object();

        /// <summary>The base address, e.g. http://127.0.0.1:8765/ (OPENAI_BASE_URL is this + "v1").</summary>
        public string Url { get; }

        /// <summary>Every request body received, in order (for a run's log).</summary>
        public List<string> Requests { get; } = new List<string>();

        public Server(int port, string repliesFile = null)
        {
            Url = "http://127.0.0.1:" + port + "/";
            _listener.Prefixes.Add(Url);
            if (!string.IsNullOrEmpty(repliesFile))
            {
                AddReplies(File.ReadAllText(repliesFile));
            }
        }

        /// <summary>Adds replies written as in a replies file (separated by lines holding only "%%").</summary>
        public void AddReplies(string text)
        {
            lock (_lock)
            {
                foreach (string reply in Regex.Split(text.Replace("\r\n", "\n"), "^" + ReplySeparator + "\n?", RegexOptions.Multiline))
                {
                    if (reply.Trim().Length > 0) _replies.Enqueue(reply.TrimEnd('\n'));
                }
            }
        }

        public void Start()
        {
            _listener.Start();
            Task.Run(() => listen());
        }

        public void Dispose()
        {
            try { _listener.Stop(); _listener.Close(); } catch (ObjectDisposedException) { }
        }

        private void listen()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext context;
                try { context = _listener.GetContext(); }
                catch (Exception) { return; }
                Task.Run(() => handle(context));
            }
        }

        private void handle(HttpListenerContext context)
        {
            HttpListenerResponse response = context.Response;
            try
            {
                string body;
                using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8)) body = reader.ReadToEnd();
                lock (_lock) Requests.Add(body);
                string path = context.Request.Url.AbsolutePath.TrimEnd('/');
                bool anthropic = path.EndsWith("/v1/messages");
                if (!anthropic && !path.EndsWith("/chat/completions") && !path.EndsWith("/embeddings"))
                {
                    writeJson(response, 404, openAIError("Unknown path " + path, "invalid_request_error"));
                    return;
                }
                string key = anthropic ? context.Request.Headers["x-api-key"]
                    : (context.Request.Headers["Authorization"] ?? "").Replace("Bearer", "").Trim();
                // Any non-empty key is accepted, whereas the real services also refuse a key they
                // do not know.
                if (string.IsNullOrEmpty(key))
                {
                    writeJson(response, 401, anthropic
                        ? new JObject { ["type"] = "error", ["error"] = new JObject { ["type"] = "authentication_error", ["message"] = "x-api-key header is required" } }
                        : openAIError("You didn't provide an API key.", "invalid_request_error"));
                    return;
                }
                JObject request = JObject.Parse(body);
                if (path.EndsWith("/embeddings")) { writeJson(response, 200, embeddings(request)); return; }

                List<string> texts = messageTexts(request, anthropic);
                string reply = nextReply(texts);
                int inputTokens = tokens(string.Concat(texts)), outputTokens = tokens(reply);
                string id = (anthropic ? "msg_" : "chatcmpl-") + Guid.NewGuid().ToString("N");
                // A request without a model, or without max_tokens on the Anthropic path, is still
                // answered here, where the services refuse it.
                string model = (string)request["model"] ?? "";
                if ((bool?)request["stream"] == true)
                {
                    response.StatusCode = 200;
                    response.ContentType = "text/event-stream";
                    response.SendChunked = true;
                    if (anthropic) streamAnthropic(response.OutputStream, id, model, reply, inputTokens, outputTokens);
                    else streamOpenAI(response.OutputStream, id, model, reply);
                    response.OutputStream.Close();
                }
                else if (anthropic)
                {
                    writeJson(response, 200, new JObject
                    {
                        ["id"] = id, ["type"] = "message", ["role"] = "assistant", ["model"] = model,
                        ["content"] = new JArray(new JObject { ["type"] = "text", ["text"] = reply }),
                        ["stop_reason"] = "end_turn", ["stop_sequence"] = null,
                        ["usage"] = new JObject { ["input_tokens"] = inputTokens, ["output_tokens"] = outputTokens }
                    });
                }
                else
                {
                    writeJson(response, 200, new JObject
                    {
                        ["id"] = id, ["object"] = "chat.completion", ["created"] = DateTimeOffset.UtcNow.ToUnixTimeSeconds(), ["model"] = model,
                        ["choices"] = new JArray(new JObject
                        {
                            ["index"] = 0, ["message"] = new JObject { ["role"] = "assistant", ["content"] = reply }, ["finish_reason"] = "stop"
                        }),
                        ["usage"] = new JObject { ["prompt_tokens"] = inputTokens, ["completion_tokens"] = outputTokens, ["total_tokens"] = inputTokens + outputTokens }
                    });
                }
            }
            catch (Exception ex)
            {
                // Every failure, such as a body that is not JSON, gets an OpenAI-shaped 400 here,
                // even on the Anthropic path, whose real errors use the type and error fields
                // shown above.
                try { writeJson(response, 400, openAIError(ex.Message, "invalid_request_error")); } catch (Exception) { }
            }
        }

        /// <summary>The system prompt (Anthropic's top-level field) and the text of each message, in order.</summary>
        private static List<string> messageTexts(JObject request, bool anthropic)
        {
            var texts = new List<string>();
            if (anthropic && request["system"] != null) texts.Add(contentText(request["system"]));
            foreach (JToken message in (request["messages"] as JArray) ?? new JArray())
            {
                texts.Add(contentText(message["content"]));
            }
            return texts;
        }

        /// <summary>
        /// Blocks without a text field, such as images or tool results, add an empty string, so
        /// they change neither the echoed reply nor the token count.
        /// </summary>
        private static string contentText(JToken content)
        {
            if (content == null || content.Type == JTokenType.Null) return "";
            if (content.Type == JTokenType.String) return (string)content;
            // a list of blocks: [{"type":"text","text":"..."}, ...]
            return string.Concat(content.Select(b => (string)b["text"] ?? ""));
        }

        private string nextReply(List<string> texts)
        {
            lock (_lock)
            {
                if (_replies.Count > 0) return _replies.Dequeue();
            }
            string last = texts.Count > 0 ? texts[texts.Count - 1].Trim() : "";
            if (last.Length > 300) last = last.Substring(0, 300) + "...";
            return "I received " + texts.Count + " message(s). The last one says: " + last;
        }

        /// <summary>
        /// Not the services' tokenizer: a 10-character text counts (10 + 3) / 4 = 3 tokens, and an
        /// empty one counts 0.
        /// </summary>
        private static int tokens(string text) => (text.Length + 3) / 4;

        /// <summary>
        /// No ping events are interleaved, unlike the Anthropic stream.
        /// </summary>
        private static void streamAnthropic(Stream stream, string id, string model, string reply, int inputTokens, int outputTokens)
        {
            writeEvent(stream, "message_start", new JObject
            {
                ["type"] = "message_start",
                ["message"] = new JObject
                {
                    ["id"] = id, ["type"] = "message", ["role"] = "assistant", ["model"] = model, ["content"] = new JArray(),
                    ["usage"] = new JObject { ["input_tokens"] = inputTokens, ["output_tokens"] = 0 }
                }
            });
            writeEvent(stream, "content_block_start", new JObject { ["type"] = "content_block_start", ["index"] = 0, ["content_block"] = new JObject { ["type"] = "text", ["text"] = "" } });
            foreach (string piece in pieces(reply))
            {
                writeEvent(stream, "content_block_delta", new JObject { ["type"] = "content_block_delta", ["index"] = 0, ["delta"] = new JObject { ["type"] = "text_delta", ["text"] = piece } });
            }
            writeEvent(stream, "content_block_stop", new JObject { ["type"] = "content_block_stop", ["index"] = 0 });
            writeEvent(stream, "message_delta", new JObject { ["type"] = "message_delta", ["delta"] = new JObject { ["stop_reason"] = "end_turn" }, ["usage"] = new JObject { ["output_tokens"] = outputTokens } });
            writeEvent(stream, "message_stop", new JObject { ["type"] = "message_stop" });
        }

        /// <summary>
        /// No usage chunk is sent, even when the request asks for one through stream_options.
        /// </summary>
        private static void streamOpenAI(Stream stream, string id, string model, string reply)
        {
            long created = DateTimeOffset.UtcNow.ToUnixTimeSeconds();
            bool first = true;
            foreach (string piece in pieces(reply).Concat(new string[] { null }))
            {
                var delta = new JObject();
                if (first) delta["role"] = "assistant";
                if (piece != null) delta["content"] = piece;
                first = false;
                writeEvent(stream, null, new JObject
                {
                    ["id"] = id, ["object"] = "chat.completion.chunk", ["created"] = created, ["model"] = model,
                    ["choices"] = new JArray(new JObject { ["index"] = 0, ["delta"] = delta, ["finish_reason"] = piece == null ? "stop" : null })
                });
            }
            writeLine(stream, "data: [DONE]\n\n");
        }

        /// <summary>The reply cut into words (each keeps the white space after it), as a service streams it.</summary>
        private static IEnumerable<string> pieces(string reply) => Regex.Split(reply, @"(?<=\s)(?=\S)").Where(p => p.Length > 0);

        private static void writeEvent(Stream stream, string eventName, JObject data)
        {
            writeLine(stream, (eventName == null ? "" : "event: " + eventName + "\n") + "data: " + data.ToString(Formatting.None) + "\n\n");
        }

        private static void writeLine(Stream stream, string text)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(text);
            stream.Write(bytes, 0, bytes.Length);
            stream.Flush();
        }

        private static JObject embeddings(JObject request)
        {
            JToken input = request["input"];
            List<string> inputs = input.Type == JTokenType.Array ? input.Select(t => (string)t).ToList() : new List<string> { (string)input };
            var data = new JArray();
            for (int i = 0; i < inputs.Count; i++)
            {
                data.Add(new JObject { ["object"] = "embedding", ["index"] = i, ["embedding"] = new JArray(embedding(inputs[i] ?? "")) });
            }
            int promptTokens = inputs.Sum(s => tokens(s ?? ""));
            return new JObject
            {
                ["object"] = "list", ["data"] = data, ["model"] = (string)request["model"] ?? "",
                ["usage"] = new JObject { ["prompt_tokens"] = promptTokens, ["total_tokens"] = promptTokens }
            };
        }

        /// <summary>Counts of the words of the text, each hashed (FNV-1a) into one of EmbeddingLength places, scaled to length 1.</summary>
        public static float[] embedding(string text)
        {
            var vector = new float[EmbeddingLength];
            foreach (Match word in Regex.Matches(text.ToLowerInvariant(), @"[\p{L}\p{N}]+"))
            {
                uint hash = 2166136261;
                foreach (char c in word.Value) { hash ^= c; hash *= 16777619; }
                vector[hash % EmbeddingLength] += 1;
            }
            double norm = Math.Sqrt(vector.Sum(v => (double)v * v));
            if (norm > 0) for (int i = 0; i < vector.Length; i++) vector[i] = (float)(vector[i] / norm);
            return vector;
        }

        private static JObject openAIError(string message, string type) =>
            new JObject { ["error"] = new JObject { ["message"] = message, ["type"] = type, ["param"] = null, ["code"] = null } };

        private static void writeJson(HttpListenerResponse response, int status, JObject json)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(json.ToString(Formatting.None));
            response.StatusCode = status;
            response.ContentType = "application/json";
            response.ContentLength64 = bytes.Length;
            response.OutputStream.Write(bytes, 0, bytes.Length);
            response.OutputStream.Close();
        }
    }

    public static class Program
    {
        /// <summary>
        /// mono LanguageModelServer.exe [--port 8765] [--replies replies.txt]
        /// Then set OPENAI_BASE_URL=http://127.0.0.1:8765/v1 and ANTHROPIC_BASE_URL=http://127.0.0.1:8765
        /// (and a key in OPENAI_API_KEY / ANTHROPIC_API_KEY) for the program that talks to it.
        /// </summary>
        public static int Main(string[] args)
        {
            int port = 8765;
            string replies = null;
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                if (args[i] == "--port") port = int.Parse(args[i + 1]);
                else if (args[i] == "--replies") replies = args[i + 1];
                else { Console.Error.WriteLine("usage: LanguageModelServer [--port N] [--replies FILE]"); return 2; }
            }
            using (var server = new Server(port, replies))
            {
                server.Start();
                Console.WriteLine("Language-model stand-in listening on " + server.Url);
                Console.WriteLine("  OPENAI_BASE_URL=" + server.Url + "v1");
                Console.WriteLine("  ANTHROPIC_BASE_URL=" + server.Url.TrimEnd('/'));
                var stop = new ManualResetEvent(false);
                Console.CancelKeyPress += (s, e) => { e.Cancel = true; stop.Set(); };
                stop.WaitOne();
            }
            return 0;
        }
    }
}
