using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using Amy;
using FenbeRo;
using Newtonsoft.Json.Linq;
using Xunit;

// The wrappers' factory keeps static state and the stand-in server hands out its replies in order.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Amy.Tests
{
    /// <summary>The language-model stand-in on a free port of this machine, with the settings pointing at it.</summary>
    public sealed class ServerFixture : IDisposable
    {
        public LanguageModelServer.Server Server { get; }

        public ServerFixture()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            Server = new LanguageModelServer.Server(port);
            Server.Start();
            // Server.Url ends in a slash: it is trimmed for the Anthropic address, and for the
            // OpenAI address "v1" is added straight after it.
            Environment.SetEnvironmentVariable("ANTHROPIC_BASE_URL", Server.Url.TrimEnd('/'));
            Environment.SetEnvironmentVariable("OPENAI_BASE_URL", Server.Url + "v1");
        }

        public void Dispose() => Server.Dispose();
    }

    /// <summary>One stand-in server for all the test classes: the settings point at one address.</summary>
    [CollectionDefinition("server")]
    public class ServerCollection : ICollectionFixture<ServerFixture> { }

    [Collection("server")]
    public class ChatTests
    {
        const string LongReply = "Here is a formula for revenue: <f>[Revenue] = [Sales volume] * [Price per unit]</f> and the price is an input.";
        readonly LanguageModelServer.Server server;

        public ChatTests(ServerFixture fixture) { server = fixture.Server; }

        /// <summary>
        /// SetAPIKey also tells the factory which language model to use.
        /// UnknownLanguageModelIsRefused sets an unknown model the same way, and the factory then
        /// refuses to build a wrapper.
        /// </summary>
        static AmyWrapperBase amy(LLMToUse llm, string key = "test-key")
        {
            AIWrapperFactory.SetAPIKey(llm, key);
            return AIWrapperFactory.AI(AmyType.EditModel, path => null);
        }

        [Theory]
        [InlineData(LLMToUse.Claude)]
        [InlineData(LLMToUse.GPT4Turbo)]
        public void ChatTurnStreamsTheReplyAndAddsTheCost(LLMToUse llm)
        {
            AmyWrapperBase wrapper = amy(llm);
            var shown = new List<string>();
            wrapper.NewCompletionText += (s, e) => shown.Add(e.Text);
            // The reply must be queued before the request that consumes it, because the server
            // hands replies out in order.
            server.AddReplies(LongReply);

            // The call is not awaited, so the asserts below depend on the streamed batches having
            // reached shown by the time it returns.
            wrapper.GetResponseAsync("Please add revenue to the model.");

            // streamed text is passed on in batches of more than 40 characters, in order
            Assert.NotEmpty(shown);
            Assert.All(shown, t => Assert.True(t.Length > 40));
            // The joined batches are only required to be the start of LongReply, so the text shown
            // may stop short of the whole reply.
            Assert.StartsWith(string.Concat(shown), LongReply);

            server.AddReplies("[Price per unit] = 12 {USD}");
            // The count before the question is the index of the request this turn will send, which
            // is read back below.
            int requestsBefore = server.Requests.Count;
            Assert.Equal("[Price per unit] = 12 {USD}", wrapper.GetResponse("And the price?", false).Result);
            wrapper.UpdateCosts();
            Assert.True(wrapper.CostSoFar > 0);

            // the whole conversation is sent again: the system prompt, the streamed turn and the new question
            JObject sent = JObject.Parse(server.Requests[requestsBefore]);
            string all = sent.ToString();
            Assert.Contains("expert financial modeller", all);
            Assert.Contains("Please add revenue to the model.", all);
            Assert.Contains("And the price?", all);
            // For Claude the system prompt is not counted in messages, so index 0 is the first
            // question and index 1 is the streamed reply, sent back word for word.
            if (llm == LLMToUse.Claude) Assert.Equal(LongReply, (string)sent["messages"][1]["content"]);
        }

        [Fact]
        public void WriteFormulasBasedOnExamplesRollsTheConversationBack()
        {
            AmyWrapperBase wrapper = amy(LLMToUse.GPT4Turbo);
            wrapper.AppendUserInput("We sell widgets.", false);
            int before = wrapper.MessageCount;
            // The summary before the %% line is dropped, and only the formula part after it is
            // returned.
            server.AddReplies("Summary: widgets are sold.\n%%\n<f>[Revenue] = [Widgets sold] * [Widget price]</f>");

            string formulas = wrapper.WriteFormulasBasedOnExamples("Revenue", new List<string> { "Costs" });

            Assert.Equal("<f>[Revenue] = [Widgets sold] * [Widget price]</f>", formulas);
            // The formula request and its reply are taken out again, so the message count returns
            // to its value before the call.
            Assert.Equal(before, wrapper.MessageCount);
            // the formula request told the model what already has a formula
            Assert.Contains(server.Requests.Skip(server.Requests.Count - 1), r => r.Contains("Costs"));
        }

        [Fact]
        public void UploadedDocumentIsRemovedAfterItsQuestion()
        {
            // AITranscript's upload: the document and the canned reply are counted and dropped after the answer
            AmyWrapperBase wrapper = amy(LLMToUse.GPT4Turbo);
            // This count is taken before the upload, so that the later removal can start here.
            int first = wrapper.MessageCount;
            // There is no upload yet, so this call only checks that removing nothing does no harm.
            wrapper.RemoveLastUpload();
            wrapper.AppendUserInput("Here is the document to analyze: widgets cost 5.", true);
            wrapper.AppendResponse("Thanks. I'm reviewing that document now.");
            int last = wrapper.MessageCount;
            server.AddReplies("[Widget cost] = 5 {USD} constant");
            wrapper.GetResponse("What do widgets cost?", false).Wait();

            wrapper.RemoveMessagesBetween(first, last);

            // The document and the canned reply are gone, but the answer to the question is still
            // the last response.
            Assert.Equal(first + 1, wrapper.MessageCount);
            Assert.Equal("[Widget cost] = 5 {USD} constant", wrapper.PreviousResponse());
            Assert.DoesNotContain("widgets cost 5", wrapper.ConversationSoFar());
            // The upload was already removed by RemoveMessagesBetween, so there is nothing left
            // for this call to find.
            Assert.False(wrapper.RemoveLastUpload());
        }

        [Fact]
        public void SecondUploadRemovesTheFirstAndItsReplyWithClaude()
        {
            // AITest's upload: the document, Amy's canned reply, then the summary question and its answer
            AmyWrapperBase wrapper = amy(LLMToUse.Claude);
            wrapper.AppendUserInput("Widgets cost 5.", true);
            wrapper.AppendResponse("Thanks. I'm reviewing that now.");
            wrapper.AppendUserInput("Please summarize the document for me.", false);
            wrapper.AppendResponse("Widgets cost 5 dollars.");

            // With Claude, removing the last upload drops the document and Amy's canned reply but
            // keeps the later summary question.
            Assert.True(wrapper.RemoveLastUpload());

            Assert.DoesNotContain("reviewing that now", wrapper.ConversationSoFar());
            Assert.Contains("Please summarize the document for me.", wrapper.ConversationSoFar());
        }

        [Fact]
        public void RefusedRequestRaisesAmyException()
        {
            AmyWrapperBase wrapper = amy(LLMToUse.Claude, key: "");
            var ex = Assert.Throws<AggregateException>(() => wrapper.GetResponse("Hello", false).Wait());
            Assert.IsType<AmyException>(ex.InnerException);
            Assert.StartsWith("authentication_error", ex.InnerException.Message);
        }

        [Fact]
        public void UnknownLanguageModelIsRefused()
        {
            // The value 0 cast to LLMToUse is not a model the factory can build, so AI throws
            // before it uses its path argument.
            AIWrapperFactory.SetAPIKey((LLMToUse)0, "test-key");
            Assert.Throws<InvalidOperationException>(() => AIWrapperFactory.AI(AmyType.EditModel, null));
        }
    }
}
