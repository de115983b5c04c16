/*
 * Keeps a Claude conversation as an ordered list of user and assistant messages and sends the
 * whole list, with a fixed system prompt, on every request. GetResponse is the core path: it
 * appends the user turn, awaits the client, records token counts and the stop reason, then appends
 * the reply. Most higher-level helpers build on it and block for at most maxAITimeout. Rollback
 * and removal methods trim the list by index, so temporary exchanges such as the summary and
 * examples used to write formulas leave no trace. Example components are found by embedding
 * similarity, loaded through a static loader delegate and written into the prompt as [name] =
 * expression lines.
 */
using System;
using FenbeRo;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using ComponentSuggester;

namespace Amy
{
    /// <summary>
    /// AI Wrapper using the Anthropic Messages API (Claude).
    /// </summary>
    internal class AmyWrapperClaude : AmyWrapperBase
    {
        /// <summary>
        /// The transcript; order matters because the whole list is replayed on each request and the
        /// removal methods work by index.
        /// </summary>
        private readonly List<ClaudeMessage> _messages = new List<ClaudeMessage>();
        private readonly AnthropicMessagesClient _client;
        private readonly string _systemPrompt;
        /// <summary>
        /// Static, so each newly constructed wrapper replaces the loader that every instance uses
        /// in FewShotComponents.
        /// </summary>
        private static Func<string, IProject> LoadComponent;

        /// <summary>
        /// Token counts from the most recent GetResponse call; UpdateCosts adds them to the running
        /// totals.
        /// </summary>
        private int _lastInputTokens;
        private int _lastOutputTokens;

        internal AmyWrapperClaude(string apiKey, AmyType amyType, Func<string, IProject> loadComponent) : base(apiKey, amyType)
        {
            // Built once at construction and sent with every request and stream.
            _systemPrompt = amySystemPrompt();
            LoadComponent = loadComponent;
            _client = new AnthropicMessagesClient(apiKey, ModelMakerOptions.ClaudeModel, ModelMakerOptions.ClaudeMaxTokens);
        }

        // Pricing: $5 per 1M input tokens, $25 per 1M output tokens.
        protected override double costPerInputToken => (double)5 / 1000000;

        /// <summary>
        /// The cast to double comes before the division, because integer 25 / 1000000 would be 0;
        /// each output token adds 0.000025.
        /// </summary>
        protected override double costPerOutputToken => (double)25 / 1000000;

        public override int MaxResponseTokens => ModelMakerOptions.ClaudeMaxTokens;

        public override int MessageCount => _messages.Count;

        /// <summary>
        /// Holds the stop reason string from the last GetResponse call; the streaming path does not
        /// set it.
        /// </summary>
        public override string LastResponseCode { get; protected set; }

        //===========================================================Messages

        public override void AppendUserInput(string v, bool IsDocument)
        {
            _messages.Add(new ClaudeMessage("user", v));
            
            // Documents are also remembered by their full text, which RemoveLastUpload later
            // matches against user messages.
            if (IsDocument)
            {
                _lastDocumentUploadedText = v;
            }
        }

        public override void AppendResponse(string v)
        {
            _messages.Add(new ClaudeMessage("assistant", v));
        }

        public override List<string> AllResponses()
        {
            // Replies come back in the order they were added.
            return _messages.Where(m => m.Role == "assistant")
                            .Select(m => m.Content)
                            .ToList();
        }

        /// <summary>
        /// Returns the newest assistant message, or an empty string when there is none yet.
        /// </summary>
        public override string PreviousResponse()
        {
            var assistantMessages = _messages.Where(m => m.Role == "assistant").ToList();

            if (assistantMessages.Any())
            {
                return assistantMessages.Last().Content;
            }

            return "";
        }

        public override string ConversationSoFar()
        {
            StringBuilder result = new StringBuilder();
            foreach (var message in _messages)
            {
                // Each message becomes a line such as "user: text"; multi-line content keeps its
                // own line breaks.
                result.AppendLine(message.Role + ": " + message.Content);
            }
            return result.ToString();
        }

        //===========================================================Send messages

        public override async Task<string> GetResponse(string input, bool IsDocument)
        {
            AppendUserInput(input, IsDocument);

            // The whole transcript, now ending with this user turn, is sent, so each request grows
            // with the conversation.
            var result = await _client.CreateAsync(_systemPrompt, _messages)
                                              .ConfigureAwait(false);
            _lastInputTokens = result.InputTokens;
            _lastOutputTokens = result.OutputTokens;
            LastResponseCode = result.StopReason;
            // Record Claude's response in the shared transcript so that the
            // conversation is replayed with the assistant turns on every request.
            AppendResponse(result.Text);
            return result.Text;
        }

        /// <summary>
        /// Blocks until the stream ends; each chunk goes into the buffer and is raised through
        /// OnNewCompletionText as it arrives. Token counts and LastResponseCode are not updated on
        /// this path.
        /// </summary>
        public override void GetResponseAsync(string input)
        {
            AppendUserInput(input, false);

            StringBuilder accumulated = new StringBuilder();
            _client.StreamAsync(_systemPrompt, _messages,
                                                    s => { accumulated.Append(s); OnNewCompletionText(s); }).Wait();
            // Record the streamed response in the transcript (see GetResponse above).
            AppendResponse(accumulated.ToString());
        }

        //===========================================================

        public override void UpdateCosts()
        {
            // Each call adds the last request's counts again, so it belongs once after each
            // GetResponse.
            _inputTokensSoFar += _lastInputTokens;
            _outputTokensSoFar += _lastOutputTokens;
        }

        public override bool RemoveLastUpload()
        {
            // Searches from the end so the most recent matching upload is removed. For example,
            // [user: doc, assistant: reply, user: question] loses index 0 and then the reply that
            // shifts into index 0, leaving [user: question].
            for (int i = _messages.Count - 1; i >= 0; i--)
            {
                var message = _messages[i];

                if (message.Role != "user" || message.Content != _lastDocumentUploadedText)
                    continue;

                _messages.RemoveAt(i);

                // After the first removal the reply that followed the upload now sits at index i;
                // it is removed only when it is an assistant message.
                if (i < _messages.Count && _messages[i].Role == "assistant")
                {
                    _messages.RemoveAt(i);
                }

                // Cleared so that a second call does not remove an earlier copy of the same text.
                _lastDocumentUploadedText = "";
                return true;
            }
            // Reached when no user message matches the remembered upload text.
            return false;
        }

        /// <summary>
        /// Cuts the transcript to its first responsesSoFar messages, counting both roles. For
        /// example, 7 messages with responsesSoFar 4 lose indices 6, 5 and 4. A value at or above
        /// the count removes nothing.
        /// </summary>
        public override void RollbackToResponse(int responsesSoFar)
        {
            for (int i = _messages.Count - 1; i >= responsesSoFar; --i)
            {
                _messages.RemoveAt(i);
            }
        }

        /// <summary>
        /// Removes the inclusive range from removeTo down to removeFrom, so lower indices do not
        /// shift mid-loop. For example, removeFrom 2 and removeTo 4 removes three messages, and
        /// removeFrom above removeTo removes none.
        /// </summary>
        public override void RemoveMessagesBetween(int removeFrom, int removeTo)
        {
            for (int i = removeTo; i >= removeFrom; --i)
            {
                _messages.RemoveAt(i);
            }
            return;
        }

        //=======================================================================

        public override string ListOfFormulas()
        {
            StringBuilder allResponses = new StringBuilder();
            // Every assistant reply is joined, one per line, into a single block of text.
            var responses = AllResponses();

            for (int i = 0; i < responses.Count; i++)
            {
                allResponses.AppendLine(responses[i]);
            }
            
            // A separate one-message conversation with its own system prompt; the main transcript
            // and token counts stay untouched.
            List<ClaudeMessage> intro = new List<ClaudeMessage>()
            {
               new ClaudeMessage(role:"user", content:"Here is the text. Please extract the formulas. \n" + allResponses.ToString())
            };
            var task = _client.CreateAsync("Your job is to organize a list of formulas, which are scattered through a long piece of text, into a list. \n" +
                          "You should break the list into appropriate sections. Typical sections could include: revenue, costs, debt, and metrics. There can be others. \n" +
                          "When you create a section, write it with two asterisks before and after the name. For example **Revenue** is the Revenue section. \n" +
                          "Formulas are in the format [name] = <expression>. [Name] is the name of the item that has the formula, and <expression> is any mathematical expression, number or Excel-like formula. \n" +
                          "For example [Total costs] = ([Fixed costs] + [costs of good sold]) / [Inflation index] would be a formula. So would [interest rate] = 5%. \n",
            intro);
            // Waits at most maxAITimeout; if the request has not completed by then, the fallback
            // sentence is returned instead.
            task.Wait(maxAITimeout);
            string response;

            if (task.IsCompleted)
            {
                response = task.Result.Text;
            }
            else
            {
                response = "Sorry, didn't get a response from the AI.";
            }

            return response;
        }

        public override string GetRelevantSummary(string item)
        {
            string summaryRequest = "Thank you. Now I want you to get ready to write the model formulas.\nFirst, please summarize the conversation so far, focusing particularly on anything relevant to " + item + ".\n";
            // Goes through GetResponse, so both the request and the summary are added to the
            // transcript and the stored token counts change.
            var task = GetResponse(summaryRequest, false);
            
            task.Wait(maxAITimeout);
           
            if (task.IsCompleted)
            {
                return task.Result;
            }
            // Returned when the summary does not arrive within maxAITimeout.
            return "I can't summarize that.";
        }

        public override string WriteFormulasBasedOnExamples(string item, List<string> itemsThatAlreadyHaveFormulas)
        {
            // Returns an empty string without calling the model when item is null or empty.
            if (_messages == null || string.IsNullOrEmpty(item)) return "";

            // Message count before the temporary exchange, which RollbackToResponse later
            // restores.
            int reset = _messages.Count;

            string summary = GetRelevantSummary(item);

            this.AppendUserInput("Thank you, that's a helpful summary. Now I want you to write formulas for " + item +
                ". It's really important that at least one of the formulas has [" + item + "] on the left hand side. Also, an important reminder - do NOT write formulas for anything that already has a formula. These items are:\n" + string.Join("\n", itemsThatAlreadyHaveFormulas), false);
            // The components are matched against the summary text, not against item.
            string examplesText = FewShotExamples(summary);
            // From reset n, the summary adds two messages, the formula request one, the scripted
            // assistant turn one and the examples exchange two; all six are removed here, so only
            // the returned text survives.
            this.RollbackToResponse(reset);
            return examplesText;
        }

        public override string FewShotExamples(string examplesForWhat)
        {
            // Asks for up to three nearest components with a similarity floor of zero.
            return ShowFewShotComponentExamplesAndGetResponse(examplesForWhat, 0, 3);
        }

        private string ShowFewShotComponentExamplesAndGetResponse(string input, double minimumSimilarity, int noOfComponents)
        {
            // A scripted assistant turn goes first, so the examples arrive as the user's answer to
            // a request for them.
            AppendResponse("OK I am ready. I will make sure I don't create a new formula for anything that already has one.\nDo you have any examples to guide me, please?");
            var task = GetResponse(FewShotComponents(input, minimumSimilarity, noOfComponents), false);

            task.Wait(maxAITimeout);

            if (task.IsCompleted)
            {
                return task.Result;
            }
            return "Sorry I don't have any examples for that.";
        }

        public override string WriteOneFormulaOrAssumptionFor(string examples, string reportLineName)
        {
            // This exchange stays in the transcript, because no rollback follows it here.
            var task = GetResponse("Now I want you to write a formula for " + reportLineName + ".\n" +
                "You should use the existing items in the model if that is appropriate. For example, if you are writing a formula for [Revenue] and the model already contains an item called [Sales] you could use that in the formula as [Revenue] = [Sales] * [Price]\n" +
                "You can also choose to set the formula to be a number or assumption, if that would be typical for a financial model. For example if asked to set [Tax rate] you can set that to an appropriate percentage.\n" +
                "Here are some examples to help you:\n" + examples +
                "\nNow it's important that you just write one formula for " + reportLineName + " for now. You can write others later, ok?", false);

            task.Wait(maxAITimeout);

            if (task.IsCompleted)
            {
                return task.Result;
            }
            return "Sorry I could not think of a formula for " + reportLineName;
        }

        public override string FewShotComponents(string userRequirementText, double minSimilarity, int noOfNeighbours)
        {
            // Examples need the component embeddings to be scanned first; otherwise, or when no
            // neighbour qualifies, a fixed fallback sentence is returned.
            if (ComponentSuggester.ComponentEmbeddingManager.ComponentsScanned)
            {
                List<string> componentIds = ComponentSuggester.ComponentEmbeddingManager.FindNearestComponents(userRequirementText, minSimilarity, noOfNeighbours);

                if (componentIds.Any())
                {
                    StringBuilder componentText = new StringBuilder();
                    
                    // The header quotes noOfNeighbours, the requested number, not the number of
                    // ids found.
                    componentText.AppendLine("Here are " + noOfNeighbours.ToString() + " examples of how to respond to similar requirements.\n");
                    for (int i = 0; i < componentIds.Count; i++)
                    {
                        // Components that load as null are skipped, but numbering follows the
                        // index in componentIds, so a skipped one leaves its number unused.
                        IProject component = LoadComponent.Invoke(componentIds[i]);
                        if (component != null)
                        {
                            componentText.Append("Here is example number " + (i+1).ToString() + ". This is what it does: ");
                            componentText.AppendLine(component.Description + "\n");
                            componentText.AppendLine("Here are its formulas: ");
                            componentText.AppendLine(listOfFormulas(component.EquationNodes()));
                        }
                    }
                    componentText.AppendLine("\n\n That is all the examples. Please use them to inform your response.");
                    return componentText.ToString();
                }
                return "Sorry I don't have any examples. Please use your best judgement.";
            }
            return "Sorry I don't have any examples. Please use your best judgement.";
        }

        private static string listOfFormulas(IEnumerable<IEquationNode> equationNodes)
        {
            StringBuilder sb = new StringBuilder();
            foreach (var node in equationNodes)
            {
                // Inputs and placeholders are left out, so only nodes with a formula are listed,
                // each as [name] = expression.
                if (!node.IsInput && !node.IsPlaceholder)
                {
                    sb.AppendLine("[" + node.Name + "] = " + node.EquationOBXInternal);
                }
            }
            
            return sb.ToString();
        }

        public override string OpenboxGetBasicTimeSettings
        {
            get
            {
                // The example lines give the model both the answer format and the defaults to fall
                // back on.
                return "I want you to review the information provided so far, and extract three key parameters for the model. Those parameters are: the start date, the model duration and the model time step or periodicity.\n" +
                    "Please return them in the same format as the example below which has default values:\n" +
                    "[Start date] = 1 January 2024\n[Model duration]=10\n[Time step]=year\n" +
                    "The start date can be any valid date. Model duration must be a whole number, more than 2, and the time step can be one of the following values ONLY:month,quarter, year.\n" +
                    "If you can't find one of the parameters, use the default value given in the example above, e.g. assume the time step is 'year'.";
            }
        }

        public override string GetSensibleValuesFor
        {
            get
            {
                // The text ends by introducing a list, so the assumption names are expected to be
                // appended after it.
                return "I am going to give you a list of assumptions for this model. I want you to come up with a list of reasonable values for them, based on the conversation so far.\n" +
                       " You should report them in the format which I will now give you\n" +
                       "Report the name, the value, the units and whether it is likely to be a constant or series, in that order. \n" +
                       "Here are three important rules for writing the units. First, if the units are some form of percentage, just say '%', nothing more complicated. Second, be specific about the time they relate to - for example, write US$ per year, not just US$, if the item is an annual amount of money. \n" +
                       "And third, don't use a generic currency - always suggest a specific currency, often the currency of the country which the model is for.\n" +
                       "Always write values as numbers not as words e.g. write 35 not thirty-five. \n"+
                       "For each assumption, make an intelligent guess about whether it is a constant or whether it is a series - that is, varies over time. For example, project lifetime and total project cost are constants, but future interest rate should be a series. Write 'constant' or 'series' after the units for each assumption. \n"+
                       "Report all assumptions in the following format: [name] = <value> {units} <constant¦series>. Here are some examples: \n" +
                       "[Construction cost] = 1,000,000 {US dollars} constant \n [Sales last year] = 15,000 {widgets} series \n [Price per tonne] = 12.54 {US dollars per tonne} constant \n" +
                       "Here is the list of items I need values for:\n";
            }
        }

        public override string DealWithUnusedBefore
        {
            get
            {
                // Ends at the point where the list of unused items would follow.
                return "Here is a list of the items in the model that are not used. Some of them should be deleted, some should be merged with other items in the model and some should be put on a report.\n";
            }
        }

        public override string DealWithUnusedAfter
        {
            get
            {
                // Asks for two headed lists, with merges written as [item] <> [target]; anything
                // on neither list is to be deleted.
                return "Items that go on a report are key outputs, like NPV or other financial metrics.\n" +
                    "Items to be merged are those that are duplicates of something else already in the model. For example, an unused item called [Feedstock cost per kg] should be merged with an item called [Feedstock unit cost]. \n" +
                    "It's important to note that only items which represent the same thing should be merged. Just because one item is part of another, or contributes to another, does not mean they should be merged.\n" +
                    "For example, [Feedstock cost per kg] and [Feedstock unit cost] should be merged, but [Feedstock cost per kg] and [Feedstock per kg] should not be merged. Similarly, [Total revenue] and [Revenue] should be merged but [Gross revenue] and [Net revenue] should not be.\n" +
                    "All other items should be deleted.\n" +
                    "Please create two lists: the first list of items to go on a report and the second list of items to be merged (including what to merge with). Anything not on either list will be deleted.\n" +
                    "Here is an example of what I want to see:\n" +
                    "**Items to go on a report**\n[NPV]\n[Minimum net cash]\n\n**Items to be merged**\n[Feedstock per kg] <> [Feedstock unit cost]\n";
            }
        }
    }
}
