/*
 * Sends chat conversations to the Anthropic Messages API over HTTP and returns either one parsed
 * reply or a stream of text pieces. Callers pass a system prompt and a list of ClaudeMessage
 * turns. BuildBody turns these into a JSON body, BuildRequest adds the key, the version header and
 * the content, and one shared static HttpClient sends it. CreateAsync reads the whole reply, and
 * ParseCreateResponse joins its text blocks and token counts into a ClaudeResult. StreamAsync
 * reads server-sent event lines one by one and passes each text delta to a callback. Non-success
 * status codes and error events in the stream are thrown as AmyException.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading.Tasks;


// Direct Anthropic Messages API client: https://api.anthropic.com/v1/messages
// Non-streaming (best for long/transactional docs) + SSE streaming.

namespace Amy
{
    // Anthropic wire format: only "user" / "assistant" roles, alternating.
    // The system prompt is a SEPARATE top-level field, not a message.
    internal class ClaudeMessage
    {
        /// <summary>
        /// Copied as-is into the JSON role field, with no lowercasing or checking;
        /// BuildMessagesArray only compares the first message's role, ignoring case.
        /// </summary>
        public string Role;     // "user" or "assistant"
        public string Content;
        public ClaudeMessage(string role, string content) { Role = role; Content = content; }
    }

    /// <summary>
    /// Holds one non-streaming reply: the joined text of all text blocks, the stop reason (empty if
    /// absent) and token counts (0 if absent).
    /// </summary>
    internal class ClaudeResult
    {
        public string Text;
        public string StopReason;
        public int InputTokens;
        public int OutputTokens;
    }

    /// <summary>
    /// Instance state is only the key, model and token limit, all set once in the constructor; the
    /// HTTP client is static and shared by every instance.
    /// </summary>
    internal sealed class AnthropicMessagesClient
    {
        // ANTHROPIC_BASE_URL (e.g. http://127.0.0.1:8765) points the client at another server.
        private static string Endpoint => (Environment.GetEnvironmentVariable("ANTHROPIC_BASE_URL") ?? "https://api.anthropic.com").TrimEnd('/') + "/v1/messages";
        /// <summary>
        /// Sent in the anthropic-version header on every request, next to the API key.
        /// </summary>
        private const string AnthropicVersion = "2023-06-01";

        /// <summary>
        /// Created once in the static constructor, so connections are reused across calls instead
        /// of a client being built per request.
        /// </summary>
        private static readonly HttpClient httpClient;

        private readonly string _apiKey;
        private readonly string _model;
        private readonly int _maxTokens;

        /// <summary>
        /// Runs once, before the type is first used, so the TLS setting and the client exist before
        /// any request; the TLS setting is process-wide and also affects other HTTP code.
        /// </summary>
        static AnthropicMessagesClient()
        {
            // needed so .NET Framework hosts use TLS 1.2
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;

            httpClient = new HttpClient();
            // Exceeding this makes SendAsync throw, and neither CreateAsync nor StreamAsync
            // catches that.
            httpClient.Timeout = TimeSpan.FromSeconds(300); // generous; still bounded
        }

        /// <summary>
        /// Stores settings without checks; an empty key or model only shows up when the API rejects
        /// a request.
        /// </summary>
        internal AnthropicMessagesClient(string apiKey, string model, int maxTokens)
        {
            _apiKey = apiKey;
            _model = model;
            _maxTokens = maxTokens;
        }

        // ------------------------------------------------------------------
        // Request building: Anthropic requires messages start with 'user'
        // and alternate user/assistant.
        // ------------------------------------------------------------------
        private static JArray BuildMessagesArray(IReadOnlyList<ClaudeMessage> messages)
        {
            // Copies each turn into a JSON object in order; it fixes only a leading assistant turn
            // and does not merge or reorder consecutive turns with the same role.
            JArray arr = new JArray();

            // Guard: if somehow we still lead with 'assistant', prepend a user turn.
            if (messages.Count > 0 && string.Equals(messages[0].Role, "assistant", StringComparison.OrdinalIgnoreCase))
            {
                // Example: turns [assistant "Hi", user "Q"] become [user "Let's begin.", assistant
                // "Hi", user "Q"], so the array starts with a user turn.
                JObject begin = new JObject();
                begin["role"] = "user";
                begin["content"] = "Let's begin.";
                arr.Add(begin);
            }

            foreach (ClaudeMessage m in messages)
            {
                JObject obj = new JObject();
                obj["role"] = m.Role;       // must be lowercase 'user' | 'assistant'
                obj["content"] = m.Content;  // valid as a plain string
                arr.Add(obj);
            }
            return arr;
        }

        /// <summary>
        /// The stream flag both adds stream:true here and sets the Accept header in BuildRequest,
        /// so both calls must get the same value.
        /// </summary>
        private JObject BuildBody(string system, IReadOnlyList<ClaudeMessage> messages, bool stream)
        {
            JObject body = new JObject();
            body["model"] = _model;
            body["max_tokens"] = _maxTokens;

            // A null or empty prompt leaves the field out entirely instead of sending an empty
            // string.
            if (!string.IsNullOrEmpty(system))
            {
                body["system"] = system; // TOP-LEVEL field, NOT a message role
            }

            body["messages"] = BuildMessagesArray(messages);

            // Without this field the API returns one complete JSON reply instead of events.
            if (stream)
            {
                body["stream"] = true;
            }
            return body;
        }

        /// <summary>
        /// A new request is built for each call because an HttpRequestMessage cannot be sent twice;
        /// callers dispose it with using.
        /// </summary>
        private HttpRequestMessage BuildRequest(JObject body, bool stream)
        {
            HttpRequestMessage req = new HttpRequestMessage(HttpMethod.Post, Endpoint);
            // Key and version go on each request, not on the shared client's default headers, so
            // instances with different keys don't interfere.
            req.Headers.Add("x-api-key", _apiKey);
            req.Headers.Add("anthropic-version", AnthropicVersion);
            if (stream)
            {
                req.Headers.Accept.Add(new MediaTypeWithQualityHeaderValue("text/event-stream"));
            }
            string json = JsonConvert.SerializeObject(body);
            req.Content = new StringContent(json, Encoding.UTF8, "application/json");
            return req;
        }

        // Anthropic error bodies look like:
        // {"type":"error","error":{"type":"invalid_request_error","message":"..."}}
        private static AmyException BuildExceptionFromErrorBody(string responseText)
        {
            // Never throws: a body that is not JSON, such as an HTML proxy page, falls into the
            // catch and is wrapped whole.
            try
            {
                JObject err = JObject.Parse(responseText);
                JToken e = err["error"];
                // Example: {"error":{"type":"overloaded_error","message":"Busy"}} gives
                // "overloaded_error: Busy"; valid JSON without an error object gives
                // "unknown_error: " followed by the whole body.
                string type = e != null && e["type"] != null ? (string)e["type"] : "unknown_error";
                string message = e != null && e["message"] != null ? (string)e["message"] : responseText;
                return new AmyException(type + ": " + message);
            }
            catch (Exception)
            {
                return new AmyException("Anthropic API error: " + responseText);
            }
        }

        // ------------------------------------------------------------------
        // Non-streaming (Create)
        // ------------------------------------------------------------------
        private static ClaudeResult ParseCreateResponse(string responseText)
        {
            JObject root = JObject.Parse(responseText);
            StringBuilder sb = new StringBuilder();

            // If content is missing or is not an array, Text ends up empty and nothing fails.
            JArray content = root["content"] as JArray;
            if (content != null)
            {
                foreach (JToken block in content)
                {
                    string t = block["type"] != null ? (string)block["type"] : "";
                    if (t == "text")
                    {
                        // Several text blocks are concatenated with no separator between them.
                        sb.Append((string)block["text"]);
                    }
                    // ignore tool_use / thinking blocks for plain chat
                }
            }

            JToken usage = root["usage"];
            ClaudeResult result = new ClaudeResult();
            result.Text = sb.ToString();
            // The stop reason is passed through unchanged, so a caller can tell when a reply
            // stopped at the max_tokens limit.
            result.StopReason = root["stop_reason"] != null ? (string)root["stop_reason"] : "";
            // Missing usage or token counts give 0 rather than an error.
            result.InputTokens = (usage != null && usage["input_tokens"] != null) ? (int)usage["input_tokens"] : 0;
            result.OutputTokens = (usage != null && usage["output_tokens"] != null) ? (int)usage["output_tokens"] : 0;
            return result;
        }

        /// <summary>
        /// The body is read before the status is checked, so the error text is available for the
        /// exception; ConfigureAwait(false) keeps these awaits off the caller's context.
        /// </summary>
        public async Task<ClaudeResult> CreateAsync(string system, IReadOnlyList<ClaudeMessage> messages)
        {
            JObject body = BuildBody(system, messages, false);

            using (HttpRequestMessage request = BuildRequest(body, false))
            using (HttpResponseMessage response = await httpClient.SendAsync(request).ConfigureAwait(false))
            {
                string responseText = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                if (!response.IsSuccessStatusCode)
                {
                    throw BuildExceptionFromErrorBody(responseText);
                }
                return ParseCreateResponse(responseText);
            }
        }

        // ------------------------------------------------------------------
        // Streaming (StreamAsync) - parses Anthropic SSE events.
        // Surfaces real API errors as AmyException instead
        // of silently returning nothing, so failures are diagnosable.
        // ------------------------------------------------------------------
        public async Task StreamAsync(string system, IReadOnlyList<ClaudeMessage> messages,
                                      Action<string> onTextDelta)
        {
            // onTextDelta runs once per text_delta event, in arrival order, on whatever thread the
            // read continues on; the task ends at message_stop or when the stream closes.
            JObject body = BuildBody(system, messages, true);

            // ResponseHeadersRead lets SendAsync return as soon as headers arrive, so events can
            // be read while the body is still arriving.
            using (HttpRequestMessage request = BuildRequest(body, true))
            using (HttpResponseMessage response = await httpClient
                .SendAsync(request, HttpCompletionOption.ResponseHeadersRead)
                .ConfigureAwait(false))
            {
                if (!response.IsSuccessStatusCode)
                {
                    // The body is read in full only on failure, before any events are parsed.
                    string errText = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                    throw BuildExceptionFromErrorBody(errText);
                }

                using (Stream stream = await response.Content.ReadAsStreamAsync().ConfigureAwait(false))
                using (StreamReader reader = new StreamReader(stream))
                {
                    string line;
                    // ReadLineAsync returns null when the server closes the stream, so a stream
                    // without message_stop still ends normally with no exception.
                    while ((line = await reader.ReadLineAsync().ConfigureAwait(false)) != null)
                    {
                        // Anthropic SSE: "data: {json}" lines; "event: ..." lines are informational.
                        if (!line.StartsWith("data: ", StringComparison.Ordinal))
                        {
                            continue;
                        }

                        // Example: the line data: {"type":"ping"} leaves {"type":"ping"} for
                        // parsing.
                        string data = line.Substring("data: ".Length);
                        if (string.IsNullOrWhiteSpace(data))
                        {
                            continue;
                        }

                        JObject evt;
                        // A data line that isn't valid JSON is skipped rather than thrown, so one
                        // bad line does not end the stream.
                        try { evt = JObject.Parse(data); }
                        catch (JsonException) { continue; }

                        string type = evt["type"] != null ? (string)evt["type"] : "";

                        switch (type)
                        {
                            case "content_block_delta":
                                JToken delta = evt["delta"];
                                if (delta != null)
                                {
                                    string dType = delta["type"] != null ? (string)delta["type"] : "";
                                    if (dType == "text_delta")
                                    {
                                        // A text_delta without a text field passes null to the
                                        // callback.
                                        onTextDelta((string)delta["text"]);
                                    }
                                    // input_json_delta (tool args) arrives as separate
                                    // chunks; ignored since we don't define tools.
                                }
                                break;

                            case "error":
                                {
                                    // Surface mid-stream error events thrown as AmyException.
                                    JToken err = evt["error"];
                                    // This is the same fallback as BuildExceptionFromErrorBody,
                                    // except that the whole data line becomes the message; text
                                    // already passed to onTextDelta is not undone.
                                    string eType = (err != null && err["type"] != null) ? (string)err["type"] : "unknown_error";
                                    string eMsg = (err != null && err["message"] != null) ? (string)err["message"] : data;
                                    throw new AmyException(eType + ": " + eMsg);
                                }

                            // Returning here disposes the reader, the stream and the response
                            // through the using blocks, even if the server would send more.
                            case "message_stop":
                                return; // end of stream

                            default:
                                // message_start, content_block_start/stop,
                                // message_delta (stop_reason/usage), ping: ignore here.
                                break;
                        }
                    }
                }
            }
        }
    }
}
