using FenbeRo;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using OpenAI_API;
using OpenAI_API.Chat;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;

namespace Amy
{
    // This class is about talking to the Generative AI.
    // It will mostly be business logic and handling API calls, less of a UI around responses.
    internal partial class AmyWrapperOpenAI : AmyWrapperBase
    {
        public override void UpdateCosts()
        {
            // Usage comes from the most recent API result only, so this must be called once after
            // each response; calling it twice counts the same tokens twice, and calling it before
            // any response has come back dereferences an empty result.
            OpenAI_API.Chat.ChatUsage u = _conversationSoFar.MostRecentApiResult.Usage;
            _inputTokensSoFar += u.PromptTokens;
            _outputTokensSoFar += u.CompletionTokens;
        }

        public override string PreviousResponse()
        {
            // The Where and Any check guards Last(), which throws on an empty sequence, so the
            // empty string comes back before the assistant has replied.
            if (_conversationSoFar.Messages.Where(x => x.Role == ChatMessageRole.Assistant).Any())
            {

                return _conversationSoFar.Messages.Where(x => x.Role == ChatMessageRole.Assistant).Last().TextContent;
            }
            else
            {
                return "";
            }
        }

        public override bool RemoveLastUpload()
        {
            // Scans from the end so the most recent upload with matching text is the one removed.
            for (int i = _conversationSoFar.Messages.Count - 1; i >= 0; i--)
            {
                OpenAI_API.Chat.ChatMessage? message = _conversationSoFar.Messages[i];
                // Matches on exact text, so an ordinary user message with identical text to the
                // uploaded document would match too.
                if (message.Role == ChatMessageRole.User && message.TextContent == _lastDocumentUploadedText)
                {
                    _conversationSoFar.Messages.RemoveAt(i);
                    // The message after the upload is removed too when there is one; an upload at
                    // the very end leaves nothing after it to remove.
                    if (i < _conversationSoFar.Messages.Count)
                    {
                        _conversationSoFar.Messages.RemoveAt(i); //remove next as well
                    }
                    // Cleared so a second call cannot remove an older copy of the same document
                    // text.
                    _lastDocumentUploadedText = "";
                    return true;
                }
            }

            // False when no user message matches, including after a previous successful removal.
            return false;
        }

        public override void RollbackToResponse(int responsesSoFar)
        {
            while (_conversationSoFar.Messages.Count > responsesSoFar) _conversationSoFar.Messages.RemoveAt(responsesSoFar);
        }

        /// <summary>
        /// Sometimes we need the conversation continued so we can ask questions about the document that has been uploaded already. Amy appends those questions and then removes them to 
        /// make sure the flow of the interview doesn't get bogged down with them.
        /// </summary>
        public override string WriteFormulasBasedOnExamples(string item, List<string> itemsThatAlreadyHaveFormulas)
        {
            // An empty item returns the empty string without making any API call.
            if (_conversationSoFar is null || string.IsNullOrEmpty(item))
            {
                return ""; //can't ask until a file has been uploaded
            }
            //0 - remember where we are in the conversation so far
            int startPoint = _conversationSoFar.Messages.Count;

            //1A - ask Amy for so-far summary
            string relevantSummary = GetRelevantSummary(item);

            //1B - tell Amy what she's asked to write - first remind of item, then describe what she is
            //not asked to write
            _conversationSoFar.AppendUserInput($"Thank you, that's a helpful summary. Now I want you to write formulas for {item}. It's really important that at least one of the formulas has [{item}] on the left hand side. Also, an important reminder - do NOT write formulas for anything that already has a formula. These items are:\n{string.Join("\n", itemsThatAlreadyHaveFormulas)}");
            //2 - ask for formulas that are currently not present  
            string returnVal = FewShotExamples(relevantSummary);

            //3 - remove the messages we've added since the document was uploaded
            RollbackToResponse(startPoint);

            // By this point every message added here, including the summary exchange, has been
            // rolled back, so only the returned text remains.
            return returnVal;
        }

        //get examples of how to do things. USE SPARINGLY - EVEN LIMIT = 0 will 
        //produce some tokens and an API call, so keep it to when you need them
        public override string FewShotExamples(string examplesForWhat)
        {
            //for now it's just components
            return ShowFewShotComponentExamplesAndGetResponse(examplesForWhat, 0, _noOfComponentNeighbours);

        }

        //here we need a specific summary to do one particular thing; it's a 'meta' summary
        //which should not be recorded in the compressed summary or important that the
        //user sees it
        public override string GetRelevantSummary(string item)
        {
            // The same summary request is also made inside WriteFormulasBasedOnExamples, which
            // rolls it back afterwards; called on its own, the prompt and the reply stay in the
            // conversation.
            string prompt = "Thank you. Now I want you to get ready to write the model formulas.\nFirst, please summarize the conversation so far, focusing particularly on anything relevant to " + item + ".\n";
            Task<string> summaryTask = GetResponse(prompt, false);
            // Wait with a timeout blocks the caller; if it times out the request is still awaited
            // so its reply lands before the caller changes the conversation again.
            summaryTask.Wait(maxAITimeout);
            if (summaryTask.IsCompleted)
            {
                // Result rethrows any exception from the task wrapped in an AggregateException,
                // because a faulted task also counts as completed.
                return summaryTask.Result;
            }
            else
            {
                try
                {
                    summaryTask.Wait();
                }
                catch (AggregateException)
                {
                }
                return "I can't summarize that.";
            }
        }

        public override void RemoveMessagesBetween(int removeFrom, int removeTo)
        {
            for (int i = removeTo; i >= removeFrom; --i) _conversationSoFar.Messages.RemoveAt(i);
        }

        //let Amy do the hard work - feed in a list of examples I send her
        public override string WriteOneFormulaOrAssumptionFor(string examples, string reportLineName)
        {

            //first, why am I writing this? because I need the AI to write a lot more formulas
            //then it used to and often doesn't even include the item I asked for in the task

            Task<string> writeTask
                = GetResponse($"Now I want you to write a formula for {reportLineName}.\nYou should use the existing items in the model if that is appropriate. " +
                $"For example, if you are writing a formula for [Revenue] and the model already contains an item called [Sales] you could use that in the formula as [Revenue] = [Sales] * [Price]\n" +
                $"You can also choose to set the formula to be a number or assumption, if that would be typical for a financial model. For example if asked to set [Tax rate] you can set that to an appropriate percentage.\n" +
                $"Here are some examples to help you:\n{examples}\nNow it's important that you just write one formula for {reportLineName} for now. You can write others later, ok?"
                , false);
            // Like the summary call, the prompt and the reply stay in the conversation; this
            // method does not roll them back.
            writeTask.Wait(maxAITimeout);
            if (writeTask.IsCompleted)
            {
                return writeTask.Result;
            }
            else
            {
                // A timeout is reported as ordinary reply text, so callers cannot tell it apart
                // from a real answer without comparing the string.
                return $"Sorry I could not think of a formula for {reportLineName}";
            }
        }

        /// <summary>
        /// The setter always throws; the value is read only from the most recent API result.
        /// </summary>
        public override string LastResponseCode { get => _conversationSoFar.MostRecentApiResult.Id; protected set => throw new InvalidOperationException(); }

        /// <summary>
        /// ListOfFormulas uses this for its conversation, while the constructor sets its own
        /// literal 4000, so changing this leaves the main conversation unchanged.
        /// </summary>
        public override int MaxResponseTokens => 4000; // this is crucial otherwise response is truncated and recovery is painful

        public override int MessageCount => _conversationSoFar.Messages.Count;

        //for now it fixed, later on maybe it'll vary
        internal const string _GPTmodelVersion = "gpt-4o";

        //pricing for GPT 4 Omni is here: https://openai.com/api/pricing/
        protected override double costPerInputToken => 10.0 / 1000000; //ten dollars per million

        /// <summary>
        /// Input and output are priced the same here, 10 dollars per million tokens; for example
        /// 1,500 tokens cost 0.015 dollars.
        /// </summary>
        protected override double costPerOutputToken => 10.0 / 1000000;

        //class variables
        OpenAI_API.OpenAIAPI _openAIAPI;
        OpenAI_API.Chat.Conversation _conversationSoFar;

        /// <summary>
        /// Static, so each new instance replaces the loader for every instance.
        /// </summary>
        protected static Func<string, IProject> LoadComponent;

        protected const int _noOfComponentNeighbours = 3;
        /// <summary>
        /// Never assigned in the shown code, so the conversation is created with its default of
        /// zero.
        /// </summary>
        protected double temperature;

        //constructor
        internal AmyWrapperOpenAI(string APIKey, AmyType amyType, Func<string, IProject> loadComponent) : base(APIKey, amyType)
        {
            // Sets TLS 1.2 process-wide as a side effect before any request is made.
            _openAIAPI = getOpenAILink(APIKey);
            _conversationSoFar = _openAIAPI.Chat.CreateConversation(new()
            {
                Model = _GPTmodelVersion,
                Temperature = temperature,
                MaxTokens = 4000 //enough to write a long essay
            });
            LoadComponent = loadComponent; //pass this in so we don't need to a reference to UIControls
            // The system prompt must be the first message; rolling back to zero would remove it.
            _conversationSoFar.AppendSystemMessage(amySystemPrompt());
            _inputTokensSoFar = 0;
            _outputTokensSoFar = 0;
        }

        public override string ConversationSoFar()
        {
            return _conversationSoFar.ToString();
        }

        static OpenAI_API.OpenAIAPI getOpenAILink(string key)
        {
            // This replaces the protocol setting for the whole process, not just this client.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
            // OPENAI_BASE_URL (e.g. http://127.0.0.1:8765/v1) points the library at another server.
            string baseUrl = Environment.GetEnvironmentVariable("OPENAI_BASE_URL");
            OpenAI_API.OpenAIAPI api = new(new OpenAI_API.APIAuthentication(key));
            if (!string.IsNullOrEmpty(baseUrl)) api.ApiUrlFormat = baseUrl.TrimEnd('/') + "/{1}";
            return api;
        }

        public override void AppendUserInput(string v, bool IsDocument)
        {
            ChatMessage transcript = new(ChatMessageRole.User, v);
            _conversationSoFar.AppendMessage(transcript);
            if (IsDocument)
            {
                // Remembered so RemoveLastUpload can later find this exact text.
                _lastDocumentUploadedText = v;
            }
        }

        public override void AppendResponse(string v)
        {
            // Inserted as an assistant turn without any API call, so no usage is recorded for it.
            _conversationSoFar.AppendExampleChatbotOutput(v);
        }

        public override List<string> AllResponses()
        {
            // Uses Content rather than the TextContent used in PreviousResponse.
            return _conversationSoFar.Messages
                .Where(x => x.Role == OpenAI_API.Chat.ChatMessageRole.Assistant)
                .Select(x => x.Content).ToList();
        }

        public async override Task<string> GetResponse(string input, bool IsDocument)
        {
            AppendUserInput(input, IsDocument);
            // The reply is added to the conversation by the library before the finish reason is
            // checked below. The library's awaits go on on the caller's context: off the UI thread,
            // which may be waiting for this task.
            await Task.Run(() => _conversationSoFar.GetResponseFromChatbotAsync()).ConfigureAwait(false);
            ChatChoice response = _conversationSoFar.MostRecentApiResult.Choices[0];
            switch (response.FinishReason)
            {
                case "function_call":
                    // A null function call description would throw here, before NameEnum is read.
                    FunctionCallDescription? f = JsonConvert.DeserializeObject<FunctionCallDescription>(response.Message.TextContent);
                    switch (f.NameEnum)
                    {
                        case FunctionEnum.GetCurrentModel:
                            throw new NotImplementedException("Get Current Model");
                        case FunctionEnum.GetComponents:
                            // Answering a function call sends another request, so one GetResponse
                            // call can make two API calls.
                            return ShowFewShotComponentExamplesAndGetResponse(f, 0, _noOfComponentNeighbours);
                        case FunctionEnum.Unknown: //some other unknown function - no response
                            break;
                    }
                    break;
                case "stop":
                    // Any finish reason other than a function call or a stop throws, including a
                    // length cutoff.
                    return response.ToString();
                default:
                    throw new AmyException(response.FinishReason); //should been handled earlier
            }
            // Reached only for the Unknown function, which returns an empty reply.
            return "";
        }

        private string ShowFewShotComponentExamplesAndGetResponse(string input,
                                                                    double minimumSimilarity,
                                                                    int noOfComponents)
        {

            // Pretends the assistant asked for examples, so the examples that follow read as the
            // user's answer.
            _conversationSoFar
                .AppendExampleChatbotOutput("OK I am ready. I will make sure I don't create a new formula for anything that already has one.\nDo you have any examples to guide me, please?");
            // Blocking Wait inside a method that GetResponse itself can reach during a function
            // call; the nested request runs on the same conversation.
            Task<string> returnTask = GetResponse(FewShotComponents(input, minimumSimilarity, noOfComponents), false);
            returnTask.Wait(maxAITimeout);
            if (returnTask.IsCompleted)
            {
                return returnTask.Result;
            }
            else
            {
                return $"Sorry I don't have any examples for that.";
            }
        }

        //called from ChatGPT
        private string ShowFewShotComponentExamplesAndGetResponse(FunctionCallDescription fnRequested, double minimumSimilarity, int noOfComponents)
        {
            // A null parameters dictionary would throw on ContainsKey.
            Dictionary<string, string>? parameters = fnRequested.Parameters();
            if (parameters.ContainsKey("userRequirement"))
            {
                return ShowFewShotComponentExamplesAndGetResponse(parameters["userRequirement"], minimumSimilarity, noOfComponents);
            }
            else
            {
                return "Sorry, I'm not sure how to do that. Please try rephrasing your question.";
            }
        }
        public override string FewShotComponents(string userRequirementText, double minSimilarity, int noOfNeighbours)
        {
            // If components were never scanned, the same fallback text is returned, so the AI is
            // still asked without examples.
            if (ComponentSuggester.ComponentEmbeddingManager.ComponentsScanned)
            {
                List<string>? componentIds = ComponentSuggester.ComponentEmbeddingManager.FindNearestComponents(userRequirementText, minSimilarity, noOfNeighbours);
                if (componentIds.Any())
                {
                    //build up a bit of context to provide the AI - we do this each time we run so we don't keep holdng the components
                    //in memory. There are a LOT so this is much more efficient
                    StringBuilder sb = new();
                    // The count stated is the number requested, not the number found, and loads
                    // that return null are skipped, so the text can promise more examples than
                    // follow.
                    sb.AppendLine($"Here are {noOfNeighbours} examples of how to respond to similar requirements.\n");
                    for (int l = 0; l < componentIds.Count; l++)
                    {
                        IProject? project =  LoadComponent(componentIds[l]);
                        if (project is not null)
                        {
                            // Numbering follows the search order, so a skipped null load leaves a
                            // gap in the numbers.
                            sb.Append($"Here is example number {l + 1}. This is what it does: ");
                            sb.AppendLine($"{project.Description}\n");
                            sb.AppendLine("Here are its formulas: ");

                            sb.AppendLine(listOfFormulas(project.EquationNodes()));
                        }
                    }
                    sb.AppendLine("\n\n That is all the examples. Please use them to inform your response.");
                    return sb.ToString();
                }
                else
                {
                    return $"Sorry I don't have any examples. Please use your best judgement.";
                }
            }
            else
            {
                return $"Sorry I don't have any examples. Please use your best judgement."; //Got to do this 'cos we cannot load files in a lot of environments
            }
        }

        private static string listOfFormulas(IEnumerable<IEquationNode> equationNodes)
        {
            StringBuilder output = new();
            foreach (IEquationNode item in equationNodes)
            {
                // Inputs and placeholders have no formula worth showing, so they are left out.
                if (!item.IsInput && !item.IsPlaceholder)
                {
                    output.AppendLine("[" + item.Name + "] = " + item.EquationOBXInternal);
                }
            }

            return output.ToString();
        }

        public override void GetResponseAsync(string input)
        {
            //if UI invokes this procedure then asnwer will come back as: Amy.OnNewCompletionText(result);
            _conversationSoFar.AppendUserInput(input);
            // Wait blocks until streaming finishes; each chunk reaches the UI through
            // OnNewCompletionText as it arrives.
            _conversationSoFar.StreamResponseFromChatbotAsync(
                res =>
                {

                    OnNewCompletionText(res);
                }
            ).Wait();
        }

        public override string ListOfFormulas()
        {

            StringBuilder s = new();
            // Every assistant reply goes in, including example replies that were inserted
            // directly, so the input grows with the conversation.
            List<string> allReposponses = AllResponses();
            for (int i = 0; i < allReposponses.Count; i++)
            {
                s.AppendLine(allReposponses[i].ToString());
            }


            //now we need a new chat with the right prompt
            Conversation chat = _openAIAPI.Chat.CreateConversation(new()
            {
                Model = _GPTmodelVersion,
                Temperature = 0.1,
                MaxTokens = MaxResponseTokens
            });

            // A separate conversation at low temperature keeps this extraction out of the main
            // conversation and out of its cost totals.
            chat.AppendSystemMessage("Your job is to organize a list of formulas, which are scattered through a long piece of text, into a list. \nYou should break the list into appropriate sections. Typical sections could include: revenue, costs, debt, and metrics. There can be others. \n" +
                "When you create a section, write it with two asterisks before and after the name. For example **Revenue** is the Revenue section. \n" +
                "Formulas are in the format [name] = <expression>. [Name] is the name of the item that has the formula, and <expression> is any mathematical expression, number or Excel-like formula. \n" +
                "For example [Total costs] = ([Fixed costs] + [costs of good sold]) / [Inflation index] would be a formula. So would [interest rate] = 5%. \n");

            //put in all the text
            chat.AppendUserInput("Here is the text. Please extract the formulas. \n" + s.ToString());

            //and get the result
            Task<string> result = chat.GetResponseFromChatbotAsync();
            // A late reply is discarded and the fallback text is returned instead.
            result.Wait(maxAITimeout);
            string returnVal;
            if (result.IsCompleted)
            {
                returnVal = result.Result.ToString();

            }
            else
            {
                returnVal = "Sorry, didn't get a response from the AI.";
            }
            return returnVal;
        }

        public override string OpenboxGetBasicTimeSettings => @"I want you to review the information provided so far, and extract three key parameters for the model. Those parameters are: the start date, the model duration and the model time step or periodicity.
Please return them in the same format as the example below which has default values:
[Start date] = 1 January 2024
[Model duration]=10
[Time step]=year
The start date can be any valid date. Model duration must be a whole number, more than 2, and the time step can be one of the following values ONLY:month,quarter, year.
If you can't find one of the parameters, use the default value given in the example above, e.g. assume the time step is 'year'.";

        public override string GetSensibleValuesFor => @"I am going to give you a list of assumptions for this model. I want you to come up with a list of reasonable values for them, based on the conversation so far.
 You should report them in the format which I will now give you
Report the name, the value, the units and whether it is likely to be a constant or series, in that order. 
Here are three important rules for writing the units. First, if the units are some form of percentage, just say '%', nothing more complicated. Second, be specific about the time they relate to - for example, write US$ per year, not just US$, if the item is an annual amount of money. 
And third, don't use a generic currency - always suggest a specific currency, often the currency of the country which the model is for.
Always write values as numbers not as words e.g. write 35 not thirty-five. 
For each assumption, make an intelligent guess about whether it is a constant or whether it is a series - that is, varies over time. For example, project lifetime and total project cost are constants, but future interest rate should be a series. Write 'constant' or 'series' after the units for each assumption. 
Report all assumptions in the following format: [name] = <value> {units} <constant¦series>. Here are some examples: 
[Construction cost] = 1,000,000 {US dollars} constant 
 [Sales last year] = 15,000 {widgets} series 
 [Price per tonne] = 12.54 {US dollars per tonne} constant 
Here is the list of items I need values for:
";

        public override string DealWithUnusedBefore => @"Here is a list of the items in the model that are not used. Some of them should be deleted, some should be merged with other items in the model and some should be put on a report.
";

        public override string DealWithUnusedAfter => @"Items that go on a report are key outputs, like NPV or other financial metrics.
Items to be merged are those that are duplicates of something else already in the model. For example, an unused item called [Feedstock cost per kg] should be merged with an item called [Feedstock unit cost]. 
It's important to note that only items which represent the same thing should be merged. Just because one item is part of another, or contributes to another, does not mean they should be merged.
For example, [Feedstock cost per kg] and [Feedstock unit cost] should be merged, but [Feedstock cost per kg] and [Feedstock per kg] should not be merged. Similarly, [Total revenue] and [Revenue] should be merged but [Gross revenue] and [Net revenue] should not be.
All other items should be deleted.
Please create two lists: the first list of items to go on a report and the second list of items to be merged (including what to merge with). Anything not on either list will be deleted.
Here is an example of what I want to see:
**Items to go on a report**
[NPV]
[Minimum net cash]

**Items to be merged**
[Feedstock per kg] <> [Feedstock unit cost]
";
    }
}
