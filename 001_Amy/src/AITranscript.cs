/*
 * Runs a chat window where a user describes a model to an AI, uploads documents, and then has the
 * AI build the model. The first Ask sends the scope text and asks follow-up questions. Later Asks
 * go through addResponseToUsrMessage, which asks for more when a reply was cut off. Build saves
 * the project, then buildModel runs a fixed series of AI requests whose replies are parsed with
 * regular expressions into formulas, assumptions, merges, deletions and group moves. Work runs on
 * background tasks: controls are updated through Control.Invoke when needed, and model edits go
 * through the dispatcher's InvokeAndWait. Every message shown in the grid also goes to a text
 * transcript once the model has a file name.
 */
using FenbeRo;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace Amy
{
    /// <summary>
    /// Two marshalling routes are used: WinForms controls through Control.Invoke, and project edits
    /// through the WPF dispatcher passed to the constructor. Background code must use one of them
    /// before touching either.
    /// </summary>
    public class AITranscript : System.Windows.Forms.Form
    {
        #region private members
        /// <summary>
        /// Every model edit made from a background task goes through InvokeAndWait on this
        /// dispatcher, so the build pauses until each edit has finished on the UI thread.
        /// </summary>
        private readonly System.Windows.Threading.Dispatcher uIDispatcher;
        /// <summary>
        /// Invoked at each use rather than cached, so the project is fetched at the moment it is
        /// needed.
        /// </summary>
        private readonly System.Func<IProject> _project;
        private readonly ModelMaker.MainScreen mainScreen;
        private readonly Func<string, bool> isValidOBXFormula; // test if a string is a valid formula
        private readonly AmyWrapperBase _amyWrapper;
        /// <summary>
        /// Only btnSubmit_Click changes this, from ProcessInitialScope to General on the first Ask,
        /// and nothing sets it back.
        /// </summary>
        private AmyStage _stage = AmyStage.ProcessInitialScope;

        /// <summary>
        /// Milliseconds, as taken by Task.Wait(int): 120000 ms is two minutes per request.
        /// </summary>
        const int taskTimeOut = 120000; // how long does wait for tasks to complete
        /// <summary>
        /// Set only by btnBuild_Click, as the saved model path with a .txt extension.
        /// </summary>
        private string transcriptFile; // the name of the transcript file for the model
        private string transcriptSoFar; // The transcript of the conversation so far, before we know what the transcript file is called

        #endregion

        #region controls
        private System.ComponentModel.IContainer components = null;
        internal System.Windows.Forms.TextBox txtMessage;
        private System.Windows.Forms.Button btnSubmit;
        private System.Windows.Forms.DataGridView grdConversation;
        private System.Windows.Forms.DataGridViewTextBoxColumn Formulas;
        private System.Windows.Forms.Button btnBuild;
        private System.Windows.Forms.Button btnUpload;
        #endregion

        /// <summary>
        /// Adds one grid row per call and appends the same text to the transcript. Until
        /// transcriptFile is known, text collects in transcriptSoFar and is flushed with the next
        /// line. For example, "A" then "B" before Build leaves "\nA\nB" buffered. A later "C"
        /// writes "\n\nA\nB\nC" to the file and clears the buffer.
        /// </summary>
        private void appendTextToGrid(string textToAppend)
        {
            // Ensure the grid updates are done on the UI thread
            if (grdConversation.InvokeRequired)
            {
                // Invoke is synchronous, so the row exists before the transcript is written below.
                grdConversation.Invoke(new Action(() =>
                {
                    int rowIndex = grdConversation.Rows.Add();
                    grdConversation.Rows[rowIndex].Cells[0].Value = textToAppend;
                    grdConversation.AutoResizeRow(rowIndex, DataGridViewAutoSizeRowMode.AllCellsExceptHeader);

                }));
            }
            else
            {
                int rowIndex = grdConversation.Rows.Add();
                grdConversation.Rows[rowIndex].Cells[0].Value = textToAppend;
                grdConversation.AutoResizeRow(rowIndex, DataGridViewAutoSizeRowMode.AllCellsExceptHeader);
            }

            // also write to disk file
            if (String.IsNullOrEmpty(transcriptFile)) // i.e. we don't know the model filename, yet so save to temp location
            {  transcriptSoFar += "\n" + textToAppend; }
            else
            {
                if (string.IsNullOrEmpty(transcriptSoFar))
                { File.AppendAllText(transcriptFile, "\n" + textToAppend); }
                else
                {
                    textToAppend = transcriptSoFar + "\n" + textToAppend;
                    transcriptSoFar = "";
                    File.AppendAllText(transcriptFile, "\n" + textToAppend);
                }
            }
        }
        /// <summary>
        /// Character limit for a single outgoing message and for extracted upload text. For
        /// example, a message of 400001 characters gets the "too large" reply without any AI call.
        /// </summary>
        private int _maxLength = 400000;
        /// <summary>
        /// uIDispatcher and project are required and throw ArgumentNullException when null.
        /// mainScreen and the formula validator are stored unchecked. loadComponentInternal is only
        /// handed to the wrapper factory.
        /// </summary>
        public AITranscript(System.Windows.Threading.Dispatcher UIDispatcher, System.Func<IProject> project, ModelMaker.MainScreen mainScreen,
            Func<string, bool> IsValidOBXFormula, // test if a string is a valid formula
            Func<string, IProject> loadComponentInternal) // to go and get and load a model as a component
        {
            // Controls must exist before InitializeDataGridView touches
            // grdConversation.Columns[0].
            InitializeComponent();

            uIDispatcher = UIDispatcher ?? throw new ArgumentNullException(nameof(UIDispatcher));
            _project = project ?? throw new ArgumentNullException(nameof(project));
            this.mainScreen = mainScreen;
            this.isValidOBXFormula = IsValidOBXFormula;
            // Each instance adds its own handler to the process-wide AssemblyResolve event.
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(CurrentDomain_AssemblyResolve);

            //for now just use Amy wrapper for every model - this makes Open AI come from recommendation
            _amyWrapper = AIWrapperFactory.AI(AmyType.FromTranscript, loadComponentInternal);


            InitializeDataGridView();
        }
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null)) { components.Dispose(); }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Wrapping in the single column lets long AI replies show as tall rows, which
        /// appendTextToGrid sizes with AutoResizeRow.
        /// </summary>
        private void InitializeDataGridView()
        {
            // Setup the columns, rows, and styles for the dgvConversation
            grdConversation.AllowUserToAddRows = false;
            grdConversation.Columns[0].DefaultCellStyle.WrapMode = DataGridViewTriState.True;
        }

        System.Reflection.Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
        {
            string assemblyName = args.Name.Split(',')[0];
            string assemblyPath = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), assemblyName + ".dll");

            try
            {
                return Assembly.LoadFrom(assemblyPath);
            }
            catch (Exception)
            {
                // Handle the exception or log it
                return null;
            }
        }

        private void btnSubmit_Click(object sender, EventArgs e)
        {
            // The first Ask is taken as the scope description and handled on a new task. The stage
            // switches at once, so a second Ask before that task ends already takes the general
            // path.
            if (_stage == AmyStage.ProcessInitialScope)
            { 
                // Text is read here on the UI thread, because the task must not read the control
                // itself.
                string scopeText = txtMessage.Text;
                Task a = new Task(() => { processInitialScope(scopeText); }); a.Start();
                _stage = AmyStage.General;
            }
            else
            {
                string txt = "";
                if (txtMessage.InvokeRequired) { txtMessage.Invoke(new MethodInvoker(delegate { txt = txtMessage.Text; })); }
                else { txt = txtMessage.Text; }

                askAndGeneralResponse(txt);
            }
        }
        
        /// <summary>
        /// Sends the wrapper's FollowUpPrompt and shows the reply. It returns false, with a message
        /// in the grid, if no reply comes within the timeout.
        /// </summary>
        bool askFollowUpQuestions()
        { 
            appendTextToGrid("I've finished processing the initial scope description. I'm now considering what follow up questions to ask.");
            Task<string> followUp = _amyWrapper.GetResponse(_amyWrapper.FollowUpPrompt, false);

            if (followUp.Wait(taskTimeOut))
            {
                string s = followUp.Result;
                appendTextToGrid(s.ToString());
                return true;
            }
            else
            {
                appendTextToGrid("There was a problem accessing the AI.");
                return false;
            }
        }

        /// <summary>
        /// Echoes the user's text to the grid straight away on the click's thread. It then runs the
        /// request on a new task, so the form stays responsive while the AI answers.
        /// </summary>
        private void askAndGeneralResponse(string text)
        {
            appendTextToGrid(text);

            Task task = new Task(() =>{ addResponseToGrid(text, false, new StringBuilder()); }); task.Start();

            return;
        }
        /// <summary>
        /// Disables input and shows "Processing" in the text box while a reply is fetched. The
        /// finally block always re-enables the controls, clears the box and puts the running cost
        /// in the title. For example, a CostSoFar of 0.4567 shows as "Amy: Cost so far is $0.46".
        /// </summary>
        private void addResponseToGrid(string message, bool IsDocument, StringBuilder stringBuilder)
        {
            try
            {
                this.UseWaitCursor = true;
                enableDisable(btnSubmit, false);
                enableDisable(txtMessage, false);
                updateText(txtMessage, "Processing");

                // addResponseToUsrMessage does all the waiting on the AI itself and returns a task
                // that has not been started and only wraps the finished text. Start is therefore
                // required: without it the Wait below would run to the timeout and IsCompleted
                // would stay false.
                Task<LLMResponse> task = addResponseToUsrMessage(message, IsDocument, stringBuilder, 0);
                task.Start();
                task.Wait(taskTimeOut);

                if (task.IsCompleted)
                { LLMResponse response = task.Result; appendTextToGrid(response.Text); }
                else
                { appendTextToGrid("Sorry there was a problem getting a response to that. Please try again."); }
                return;
            }
            catch (Exception) // last chance saloon is just a catchall
            {
                // Any failure is reported in the grid, breaks into an attached debugger and then
                // returns, still running the finally block.
                appendTextToGrid("Sorry there was a problem getting a response to that. Please try again.");
                if (Debugger.IsAttached) { Debugger.Break(); }
                return;
            }
            finally
            {
                //reset
                this.Invoke((MethodInvoker)(() =>{btnSubmit.Enabled = true; txtMessage.Enabled = true; this.Text = "Amy: Cost so far is $" + _amyWrapper.CostSoFar.ToString("F2"); txtMessage.Text = ""; this.UseWaitCursor = false;}));
            }
        }

        /// <summary>
        /// call chatgpt to try to get an answer - potentially use recursion to ask for continued responses when responses are too long
        /// </summary>
        private Task<LLMResponse> addResponseToUsrMessage(string message, bool IsDocument, StringBuilder stringBuilder, int stackSize)
        {
            // Every path returns an unstarted Task, including this one, because the caller always
            // calls Start on what it gets back.
            if (message.Length > _maxLength)
            { return new Task<LLMResponse>(() => { return new LLMResponse("Sorry that file is too large for me to process.", true); }); }

            try
            {
                // Continuation requests are sent as ordinary user messages to the same wrapper.
                // The stack size also counts the calls, and the StringBuilder collects every part
                // in order.
                Task<string> response = _amyWrapper.GetResponse(message, IsDocument);

                if (response.Wait(taskTimeOut))
                {
                    string s = response.Result;
                    // Costs are updated after each successful reply, so every continuation is
                    // counted in the title total.
                    _amyWrapper.UpdateCosts();
                    stringBuilder.AppendLine(s);

                    // Worked bound: calls at stack sizes 0 to 3 may each be continued, and the
                    // call at size 4 is not, because 4 > 3. That makes at most five requests for
                    // one question.
                    if (responseTooBig(s, stackSize))
                    { return addResponseToUsrMessage("Please continue and write the rest of that response.", false, stringBuilder, stackSize + 1); }
                    else
                    { return new Task<LLMResponse>(() => { return new LLMResponse(stringBuilder.ToString(), false); }); }
                }
                else
                { return new Task<LLMResponse>(() => { return new LLMResponse("There was a problem accessing the AI. Please try again.", true); }); }
            }
            catch (Exception ex)
            {
                // Only the inner message of an AggregateException, as thrown by Wait, is checked,
                // by substring. Any other exception, and any other inner message, gets the generic
                // retry text.
                if ((ex is AggregateException) && (ex.InnerException != null))
                {
                    if (ex.InnerException.Message.Contains("maximum context"))
                    { return new Task<LLMResponse>(() => { return new LLMResponse("Sorry, that file is too large for me to process. You need to close the Amy window and start again.", true); }); }
                    else if (ex.InnerException.Message.Contains("task was cancel"))
                    { return new Task<LLMResponse>(() => { return new LLMResponse("Sorry, there was a technical issue. Please can you ask your question again?", true); }); }
                }

                return new Task<LLMResponse>(() => { return new LLMResponse("Sorry, there was a technical issue. Please can you ask your question again?", true); });
            }
        }
        private const int _maxResponseStackSize = 3;
        private bool responseTooBig(string response, int responseStackSize)
        {
            if (responseStackSize > _maxResponseStackSize) { return false; }
            // Only a reply that the service cut off at MaxResponseTokens (stop reason "max_tokens")
            // is continued.
            return _amyWrapper.LastResponseCode == "max_tokens";
        }

        /// <summary>
        /// Disables Ask and Build for the whole scope step and re-enables them in finally, even if
        /// a call throws. The summary request is waited on with no timeout, so the follow-up
        /// questions are only sent after it returns.
        /// </summary>
        private void processInitialScope(string transcriptText)
        {
            enableDisable(btnSubmit, false);
            enableDisable(btnBuild, false);

            try
            {
                _amyWrapper.GetResponse("Here is a transcript of what the model needs to do. Please summarize it for me.\n\n" + transcriptText, false).Wait();

                askFollowUpQuestions();
            }
            finally
            {
                enableDisable(btnSubmit, true);
                enableDisable(btnBuild, true);
            }
        }

        /// <summary>
        /// The order of steps matters. Each review reads a fresh text of the project from
        /// TextConverter.amyVersion, so the specific review sees the changes made by the general
        /// one. Unused items are handled before inputs are populated, and structuring comes last,
        /// just before the save. An exception from any step, formula writing included, goes to
        /// Telemetry and skips the save.
        /// </summary>
        private void buildModel(IProject proj)
        {
            //build the model here
            _amyWrapper.AppendUserInput(_amyWrapper.FormulaTrainingTranscript, false);
            // Each instruction is followed by a fixed acknowledgement given as the response text,
            // so the next real request sees an accepted instruction in the conversation.
            _amyWrapper.AppendResponse("Thanks. I'm ready to write formulas on that basis.");

            _amyWrapper.AppendUserInput("I'm going to give you a list of items to calculate in the model, one by one. I want you to suggest how to calculate each one.\n" +
                "When you suggest a calculation, make sure that it is consistent with the conversation so far, particularly in terms of names.\n" +
                "Also, it is really important NOT to give a formula for something that already has one. If the model already has a formula for [Retained earnings], or something that means the same thing like [Retained earnings balance], do NOT write a new formula for it.\n" +
                "And make sure that the calculation makes sense. For example, if you are suggesting a calculation for [Variable cost], don't include anything that is a fixed cost. OK?", false);
            _amyWrapper.AppendResponse("OK. I'll be careful to be consistent, not to redefine things that already have formulas, and to make calculations make sense in the context of what they are for.");

            try
            {
                // Two callbacks are passed in: one shows progress in the form's title bar, and one
                // applies each reply's <f>-tagged formulas without overwriting existing ones.
                AmyFormulaWriter.addFormulasForReportLines(_amyWrapper, proj, x => updateText(this,x), (x,y) => addFormulasModel(x,y));

                //review the model
                updateText(this, "Reviewing model - general review");
                string review1 = reviewModelGeneral(TextConverter.amyVersion(proj, true), _amyWrapper);
                appendTextToGrid(review1);

                updateText(this, "Updating the model for general review comments.");
                // Review replies are applied with overwrite set to true, so corrected formulas
                // replace the ones already in the model.
                addFormulasModel(review1, true);

                //review
                updateText(this, "Reviewing model - specific issues");
                string review2 = reviewModelSpecific(TextConverter.amyVersion(proj, true));
                appendTextToGrid(review2);

                updateText(this, "Updating the model for specific review comments.");
                addFormulasModel(review2, true);

                //unusedItems
                updateText(this, "Dealing with any unused items.");
                processUnusedItems(proj);

                //populate inputs and placeholders
                updateText(this, "Setting initial indicative input assumptions.");
                populateAllInputsAndPlaceholders();

                //structure model?
                updateText(this, "Structuring model");
                // Inputs are grouped first, then calculations. Each structureModel call makes its
                // own EditModel wrapper, so neither grouping request carries the chat history.
                processStructureSuggestions(proj, structureModel(proj, true));
                processStructureSuggestions(proj, structureModel(proj, false));

                //save
                proj.Save();

                //done
                updateText(this, "Model complete");
            }
            catch (Exception ex)
            { Telemetry.SubmitIssue("Could not complete the model because " + ex.Message, null); }
        }

        /// <summary>
        /// Uses a fresh ReviewModel wrapper rather than _amyWrapper, so only this prompt and the
        /// project text are sent. A timeout returns a plain sentence that has no &lt;f&gt; tags, so
        /// applying it adds no formulas.
        /// </summary>
        private string reviewModelSpecific(string textOfProject)
        {
            Task<string> response = AIWrapperFactory.AI(AmyType.ReviewModel, null).GetResponse(
                "I am going to give you a description of a model and I want you to check it for common issues and suggest corrections.\n" +
                "The first issue is a calculation that refers to itself in the formula. For example [Interest] = [Interest], or [Interest] = [Base interest] + [Interest]. That makes no sense and you need to correct it by removing the reference on the right hand side.\n" +
                "For the two examples here, suggest [Interest] = 0 and [Interest] = [Base interest].\n" +
                "The second is where a formula has a number in it as well as items in [ ]. It is ok to have a number on its own, and to have 0 and 1 anywhere, but other numbers should be replaced by inputs. For example [Tax] = [Profit] * 20% should be replaced by [Tax] = [Profit] * [Tax rate]. But [Number of employees] = 3 is ok because the 3 is on its own and not with anything in square brackets.\n" +
                "The third is where the units are 'percentage' or 'percent'. Use the percentage symbol '%' instead.Here is the model:\n" +
                textOfProject + "\n\nPlease provide your review comments.", false);

            if (!response.Wait(taskTimeOut)) 
            { return "Could not access the AI. Please check your subscription and internet connection."; }
            else
            { return response.Result; }
        }

        /// <summary>
        /// Works in three passes over one AI reply. First, every bracketed name that matches a node
        /// goes onto one new report. Second, each "[A] &lt;...&gt; [B]" pair names two nodes to
        /// merge. Third, any unused node still in the list is deleted. Returns early, leaving the
        /// model unchanged, when no node is unused or the AI times out.
        /// </summary>
        private void processUnusedItems(IProject proj)
        {
            StringBuilder sbUnused = new StringBuilder();

            // A snapshot taken before any change. Later steps only remove entries from it, and
            // whatever remains is deleted.
            List<IEquationNode> unusedItemsList = proj.EquationNodes().Where(x=>x.IsUnused).ToList();
            foreach(IEquationNode eqn in unusedItemsList) { sbUnused.AppendLine(eqn.Name); }
            if (sbUnused.Length == 0) { return; }

            Task<string> response = _amyWrapper.GetResponse(_amyWrapper.DealWithUnusedBefore + sbUnused.ToString() + _amyWrapper.DealWithUnusedAfter, false);
            if (!response.Wait(taskTimeOut)) { return; }
            string s = response.Result;

            // need new report
            Regex regex = new Regex(@"\[(.*?)\]");
            MatchCollection matches = regex.Matches(s);
            IReport newReport = null;
            // The report is created only when at least one bracketed name appears, so newReport is
            // non-null inside the loop below.
            if (matches.Count > 0)
            {
                newReport = proj.NodeFactory.Report(proj);
                uIDispatcher.InvokeAndWait(new Action(() => { proj.Reports.Add(newReport); }));
            }

            foreach (Match match in matches)
            {
                string name = match.Groups[1].Value;
                IEquationNode eq = proj.FindEqnNodeByName(name, false);
                if (eq != null)
                {
                    uIDispatcher.InvokeAndWait(() => newReport.AddLine(new ModelMaker.ReportLine(eq, newReport)));
                    unusedItemsList.Remove(eq);
                }
            }

            // merge items
            Regex regex2 = new Regex(@"\[([^\]]*)\]\s<[^>]*>\s\[([^\]]*)\]");
            MatchCollection matches2 = regex2.Matches(s);
            foreach (Match match in matches2)
            {
                IEquationNode merge1 = proj.FindEqnNodeByName(match.Groups[1].Value, false);
                IEquationNode merge2 = proj.FindEqnNodeByName(match.Groups[2].Value, false);
                if (merge1 != null && merge2 != null)
                {
                    IMergeHelper merge = ModelMaker.ModelMakerBridgeService.CreateMergeHelperStatic();
                    string mergeIssue = "";
                    IEquationNode merged = null;
                    // The merge runs on the UI thread. A null result is reported to Telemetry with
                    // the reason the helper filled in, and both names still leave the delete list.
                    uIDispatcher.InvokeAndWait(() => merged = merge.DoMerge(merge1, merge2, ref mergeIssue));
                    if (merged == null) Telemetry.SubmitIssue("Could not merge because " + mergeIssue, null);
                    if (unusedItemsList.Contains(merge1)) {unusedItemsList.Remove(merge1); }
                    if (unusedItemsList.Contains(merge2)) {unusedItemsList.Remove(merge2);}
                }
            }

            // delete anything that's left
            if (unusedItemsList.Any())
            {
                uIDispatcher.InvokeAndWait(new Action(() => { deleteUnused(proj, unusedItemsList); }));
            }
        }
        /// <summary>
        /// Called inside InvokeAndWait, so each RemoveNode call runs on the UI thread.
        /// </summary>
        private static void deleteUnused(IProject project, List<IEquationNode> unusedItemsList)
        {
            foreach (IEquationNode eq in unusedItemsList)
            {
                project.RemoveNode(eq, true, true);
            }
        }

        /// <summary>
        /// Names the project can't find are skipped. Each move runs on the UI thread, one at a
        /// time.
        /// </summary>
        private void processStructureSuggestions(IProject project, string suggestions)
        {
            Dictionary<string, string> groupRequests = getStructureSuggestions(suggestions);

            foreach (var item in groupRequests)
            {
                IEquationNode eNode = project.FindEqnNodeByName(item.Key, false);
                if (eNode != null)
                {
                    uIDispatcher.InvokeAndWait(new Action(() => { TextConverter.moveToGroup(eNode, item.Value, project, 3); }));
                }
            }
        }

        /// <summary>
        /// Parses lines such as "[Revenue]&gt;**Sales**" into key "Revenue" and value "Sales".
        /// Dictionary.Add throws ArgumentException if a name appears twice, and buildModel's catch
        /// then reports it and skips the save.
        /// </summary>
        private Dictionary<string, string> getStructureSuggestions(string v)
        {
            Dictionary<string, string> ans = new Dictionary<string, string>();

            Regex outputGroupIdentifierRegex = new Regex(@"\[([^\]]+)\]>\*\*([^*]+)\*\*", RegexOptions.Compiled);
            foreach (Match match in outputGroupIdentifierRegex.Matches(v))
            { ans.Add(match.Groups[1].Value, match.Groups[2].Value); }

            return ans;
        }
        private static string structureModel(IProject proj) { return structureModel(proj, true) + "\n" + structureModel(proj, false); }
        /// <summary>
        /// True sends the inputs with the groupInputs prompt, and false sends the calculations with
        /// groupFormulas. A timeout returns a sentence that the suggestion regex will not match.
        /// </summary>
        private static string structureModel(IProject proj, bool processInputs)
        {
            AmyWrapperBase structureAI = AIWrapperFactory.AI(AmyType.EditModel, null);
            string projNames;
            string prompt;
            if (processInputs)
            {
                projNames = TextConverter.ListOfSectionsAndNamesInInputs(proj);
                prompt = structureAI.groupInputs;
            }
            else
            {
                projNames = TextConverter.ListOfSectionsAndCalculationNames(proj);
                prompt = structureAI.groupFormulas;
            }

            Task<string> response = structureAI.GetResponse(prompt + "\n" + projNames, false);

            if (!response.Wait(taskTimeOut))
            { return "Could not access the AI. Please check your subscription and internet connection."; }
            else
            { return response.Result; }
        }

        /// <summary>
        /// Works in two stages. The original conversation first summarises the requirements, then a
        /// fresh ReviewModel wrapper gets that summary plus the model text. A timeout at either
        /// stage returns the same error sentence.
        /// </summary>
        private static string reviewModelGeneral(string textOfProject, AmyWrapperBase originalAmy)
        {
            Task<string> response = originalAmy.GetResponse("Please provide a summary of the model requirements, based on our conversation so far. The summary should be a few paragraphs.", false);
            if (!response.Wait(taskTimeOut))
            { return "Could not access the AI. Please check your subscription and internet connection."; }

            Task<string> response2 = AIWrapperFactory.AI(AmyType.ReviewModel, null).GetResponse("Here is a summary of the model requirements:\n" +
                response.Result + "\n" +
                "And here is the model:\n" + textOfProject + "\n\nPlease provide your review comments.", false);

            if (!response2.Wait(taskTimeOut))
            { return "Could not access the AI. Please check your subscription and internet connection."; }
            else
            { return response2.Result; }
        }

        /// <summary>
        /// The inputs-and-placeholders list is joined one per line after the wrapper's
        /// GetSensibleValuesFor prompt. addAssumptionsToModel first applies time settings, then the
        /// returned assumptions. After that, placeholders are converted, units are set and the
        /// model is validated on the UI thread, with a wait of up to the timeout.
        /// </summary>
        private void populateAllInputsAndPlaceholders()
        {
            string projText = string.Join("\n", TextConverter.ListInputsAndPlaceholders(_project.Invoke()));
            Task<string> response = _amyWrapper.GetResponse(_amyWrapper.GetSensibleValuesFor + projText.ToString(), false);
            if (!response.Wait(taskTimeOut))
            { System.Windows.Forms.MessageBox.Show("Could not access the AI. Please check your subscription and internet connection."); return; }
            addAssumptionsToModel(response.Result);

            //dump placeholders back after the build
            Task t = new Task(() => {uIDispatcher.InvokeAndWait(new Action(() => {  mainScreen.PlaceholdersToInputs(false); mainScreen.cmdAutoUnits(); TextConverter.ValidateCurrentModel(mainScreen, false); }));  });
            t.Start();
            t.Wait(taskTimeOut);
        }

        private void enableDisable(Control control, bool enable)
        {
            if (control.InvokeRequired)
            { control.Invoke((MethodInvoker)delegate { control.Enabled = enable; }); }
            else { control.Enabled = enable; }
        }
        private void updateText(Control control, string newText)
        {
            if (control.InvokeRequired)
            { control.Invoke((MethodInvoker)delegate { control.Text = newText; }); }
            else { control.Text = newText; }
        }
        /// <summary>
        /// Applies only the text inside &lt;f&gt;...&lt;/f&gt; tags. Everything else in the reply
        /// is ignored.
        /// </summary>
        private void addFormulasModel(string text, bool overwriteExistingFormulas)
        {
            addFormulasOrAssumptionsToModel(getFormulas(text), overwriteExistingFormulas);
        }
        private void addAssumptionsToModel(string text)
        {
            setBasicModelTimeSettings(text);
            addFormulasOrAssumptionsToModel(getAssumptions(text), true);
        }

        /// <summary>
        /// ask the AI for start date, duration and time step and apply them to the current model
        /// </summary>
        private bool setBasicModelTimeSettings(string text)
        {
            // Defaults are now, 60 periods and Month. A missing line keeps its default. An
            // unparsable one falls back to now, 60 and, for the time step, Year.
            DateTime startDate = DateTime.Now;
            int modelDuration = 60;
            timeStep modelTimeStep = timeStep.Month;

            Task<string> response = _amyWrapper.GetResponse(_amyWrapper.OpenboxGetBasicTimeSettings, false);
            // This wait has no timeout, unlike most AI calls here.
            response.Wait();
            List<TextConverter.NameAndFormula> formulas = TextConverter.formulas(response.Result);

            // Names must match exactly, case included, as given by TextConverter.formulas.
            TextConverter.NameAndFormula startDateFormula = formulas.Where(x => x.Name == "Start date").FirstOrDefault();
            if (startDateFormula != null) { if (!DateTime.TryParse(startDateFormula.Expression, out startDate)) { startDate = DateTime.Now; } }


            TextConverter.NameAndFormula modelDurationFormula = formulas.Where(x => x.Name == "Model duration").FirstOrDefault();
            if (modelDurationFormula != null) { if (!int.TryParse(modelDurationFormula.Expression, out modelDuration)) { modelDuration = 60; } }

            TextConverter.NameAndFormula timeStepFormula = formulas.Where(x => x.Name == "Time step").FirstOrDefault();
            // The parse ignores case, so an expression "month" gives timeStep.Month.
            if (timeStepFormula != null) { if (!Enum.TryParse(timeStepFormula.Expression, true, out modelTimeStep)) { modelTimeStep = timeStep.Year; } }

            Task t = new Task(() => {uIDispatcher.InvokeAndWait(new Action(() => { TextConverter.SetTimeSettings(_project.Invoke(), mainScreen, startDate, modelDuration, modelTimeStep);; })); });
            t.Start();
            return t.Wait(taskTimeOut);
        }

        private static string getUploadFilePath()
        {
            // FilterIndex is 1-based, so Excel files are the initial filter. Cancelling returns
            // null, which btnUpload_Click treats as nothing to do.
            OpenFileDialog openFileDialog1 = new OpenFileDialog()
            {
                Title = "Select a PDF, Word or Excel document",
                CheckFileExists = true,
                CheckPathExists = true,
                DefaultExt = "pdf",
                Filter = "Excel files (*.xls?)|*.xls*|PDF files (*.pdf)|*.pdf|Word files (*.docx)|*.docx|Text files (*.txt)|*.txt|All files (*.*)|*.*",
                FilterIndex = 1,
                RestoreDirectory = true,
                ReadOnlyChecked = true,
                ShowReadOnly = true
            };
            //
            // Show open file dialog box
            //
            if (openFileDialog1.ShowDialog() == DialogResult.OK) { return openFileDialog1.FileName; } else { return null; }
        }

        /// <summary>
        /// The lines are shown in the grid first, then applied on the UI thread. A preview failure
        /// is swallowed so that it can't stop the formulas being added. The final Wait has no
        /// timeout.
        /// </summary>
        private void addFormulasOrAssumptionsToModel(List<string> formulasOrAssumptions, bool overwriteExistingFormulas)
        {
            appendFormulasToGrid(formulasOrAssumptions);

            //Model building on thread
            Task t = new Task(() => { uIDispatcher.InvokeAndWait(new Action(() => {
                TextConverter.AddFormulasToOpenbox(_project.Invoke(), mainScreen, formulasOrAssumptions, isValidOBXFormula, overwriteExistingFormulas);
                if (FenbeRo.ModelMakerOptions.AutoCreatePreviewForNewModel)
                {
                    try { TextConverter.PreviewCurrentModel(mainScreen, false); }
                    catch (Exception) { }
                }
            }));  }); 
            t.Start();
            t.Wait();
        }

        /// <summary>
        /// The whole list becomes one grid row. An empty list adds an empty row.
        /// </summary>
        private void appendFormulasToGrid(List<string> formulas) { appendTextToGrid(string.Join(Environment.NewLine, formulas)); }

        /// <summary>
        /// The lazy match without Singleline stops at the first &lt;/f&gt; on the same line. For
        /// example, "&lt;f&gt;[Tax] = [Profit] * [Tax rate]&lt;/f&gt;" gives "[Tax] = [Profit] *
        /// [Tax rate]".
        /// </summary>
        private static List<string> getFormulas(string text)
        {
            List<string> formulas = new List<string>();
            Regex regex = new Regex(@"<f>(.*?)</f>");
            foreach (Match match in regex.Matches(text)) { formulas.Add(match.Groups[1].Value); }
            return formulas;
        }
        private static List<string> getAssumptions(string text)
        {
            List<string> assumptions = new List<string>();
            // The greedy match runs from the first "[" on a line to the last "} constant" or "}
            // series" on that line. The whole match is kept, not a group.
            Regex regex = new Regex(@"\[.*\} (constant|series)");
            foreach (Match match in regex.Matches(text)) { assumptions.Add(match.Value); }
            return assumptions;
        }

        private void btnBuild_Click(object sender, EventArgs e)
        {
            // The project must be saved before the build so that it has a file path, and the
            // transcript name below comes from that path.
            IProject proj = _project.Invoke();

            // ask them where to save the file
            SaveFileDialog sfd = new SaveFileDialog();
            sfd.InitialDirectory = FenbeRo.ModelMakerOptions.LastModelSaveLocation;
            sfd.Filter = "Openbox files|*.obz";
            sfd.OverwritePrompt = true;
            sfd.Title = "Save Openbox file";
            if (sfd.ShowDialog() == DialogResult.OK)
            { proj.FilePath = sfd.FileName; proj.Save(); } else { return; }

            // For example, "plan.obz" gives "plan.txt" in the same folder. The next grid message
            // flushes the buffered conversation into it.
            transcriptFile = Path.ChangeExtension(sfd.FileName, "txt");

            btnBuild.Enabled = false;
            btnSubmit.Enabled = false;
            btnUpload.Enabled = false;

            // ContinueWith runs whether or not buildModel throws. It runs off the UI thread, hence
            // the Invoke to re-enable the buttons.
            Task.Run(() => buildModel(proj)).ContinueWith(task =>
            {
                // Re-enable the button regardless of success or failure on the main thread
                btnBuild.Invoke(new Action(() => {btnBuild.Enabled = true; btnUpload.Enabled = true; btnSubmit.Enabled = true; }));
            });
        }

        private void btnUpload_Click(object sender, EventArgs e)
        {
            string path = getUploadFilePath();
            if (!String.IsNullOrEmpty(path))
            {
                string inText = TextConverter.GetTextFromDoc(path);

                // The same 400000-character limit is checked before any AI call.
                if (inText.Length > _maxLength)
                { appendTextToGrid("Sorry that document is too large for me to analyze."); return; }

                // this isn't threaded, but hopefully the chance that someone upload a file and in the 
                // chance of time it takes Amy to get a response they enter a new question is so small
                // that we don't have to worry about it
                string whatToExtractFromDoc = "Please summarize that document for me.";
                // A non-empty text box replaces the default request, so the user can say what to
                // extract from the document.
                if (txtMessage.InvokeRequired) { txtMessage.Invoke(new MethodInvoker(delegate { if (!String.IsNullOrWhiteSpace(txtMessage.Text)) { whatToExtractFromDoc = txtMessage.Text; } })); }
                else { if (!String.IsNullOrWhiteSpace(txtMessage.Text)) { whatToExtractFromDoc = txtMessage.Text; } }
                
                // The message counts taken before and after the two appends are passed to
                // RemoveMessagesBetween after the reply. The document text is only in the
                // conversation for this one request.
                int firstNewIndex = _amyWrapper.MessageCount;
                _amyWrapper.RemoveLastUpload();
                _amyWrapper.AppendUserInput(inText, true);
                _amyWrapper.AppendResponse("Thanks. I'm reviewing that document now.");
                appendTextToGrid("Thanks. I'm reviewing that document now.");
                int lastNewIndex = _amyWrapper.MessageCount;

                // Runs on the click's thread, so the form waits here for the reply before the
                // document messages are removed below.
                addResponseToGrid(whatToExtractFromDoc, false, new StringBuilder());

                _amyWrapper.RemoveMessagesBetween(firstNewIndex, lastNewIndex);
                return;
            }
        }

        /// <summary>
        /// Layout code for the form. The "&amp;" in each button caption sets its Alt access key,
        /// for example Alt+A for Ask. The single column, named Formulas, holds every message.
        /// </summary>
        private void InitializeComponent()
        {
            System.Windows.Forms.DataGridViewCellStyle alternatingRowStyle = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle messageCellStyle = new System.Windows.Forms.DataGridViewCellStyle();
            this.txtMessage = new System.Windows.Forms.TextBox();
            this.btnSubmit = new System.Windows.Forms.Button();
            this.grdConversation = new System.Windows.Forms.DataGridView();
            this.Formulas = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.btnBuild = new System.Windows.Forms.Button();
            this.btnUpload = new System.Windows.Forms.Button();
            ((System.ComponentModel.ISupportInitialize)(this.grdConversation)).BeginInit();
            this.SuspendLayout();
            // 
            // txtMessage
            // 
            this.txtMessage.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.txtMessage.HideSelection = false;
            this.txtMessage.Location = new System.Drawing.Point(27, 744);
            this.txtMessage.Margin = new System.Windows.Forms.Padding(2);
            this.txtMessage.Multiline = true;
            this.txtMessage.Name = "txtMessage";
            this.txtMessage.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.txtMessage.Size = new System.Drawing.Size(645, 79);
            this.txtMessage.TabIndex = 4;
            // 
            // btnSubmit
            // 
            this.btnSubmit.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnSubmit.Location = new System.Drawing.Point(676, 744);
            this.btnSubmit.Margin = new System.Windows.Forms.Padding(2);
            this.btnSubmit.Name = "btnSubmit";
            this.btnSubmit.Size = new System.Drawing.Size(90, 27);
            this.btnSubmit.TabIndex = 5;
            this.btnSubmit.Text = "&Ask";
            this.btnSubmit.UseVisualStyleBackColor = true;
            this.btnSubmit.Click += new System.EventHandler(this.btnSubmit_Click);
            // 
            // grdConversation
            // 
            this.grdConversation.AllowUserToAddRows = false;
            this.grdConversation.AllowUserToDeleteRows = false;
            this.grdConversation.AllowUserToResizeColumns = false;
            this.grdConversation.AllowUserToResizeRows = false;
            alternatingRowStyle.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(192)))), ((int)(((byte)(255)))), ((int)(((byte)(255)))));
            this.grdConversation.AlternatingRowsDefaultCellStyle = alternatingRowStyle;
            this.grdConversation.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.grdConversation.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells;
            this.grdConversation.BackgroundColor = System.Drawing.SystemColors.Window;
            this.grdConversation.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None;
            this.grdConversation.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText;
            this.grdConversation.ColumnHeadersHeight = 29;
            this.grdConversation.ColumnHeadersVisible = false;
            this.grdConversation.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.Formulas});
            this.grdConversation.Location = new System.Drawing.Point(27, 12);
            this.grdConversation.Name = "grdConversation";
            this.grdConversation.ReadOnly = true;
            this.grdConversation.RowHeadersVisible = false;
            this.grdConversation.RowHeadersWidth = 51;
            this.grdConversation.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.grdConversation.Size = new System.Drawing.Size(739, 714);
            this.grdConversation.TabIndex = 7;
            // 
            // Formulas
            // 
            this.Formulas.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            messageCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            messageCellStyle.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.Formulas.DefaultCellStyle = messageCellStyle;
            this.Formulas.HeaderText = "Message";
            this.Formulas.MinimumWidth = 6;
            this.Formulas.Name = "Formulas";
            this.Formulas.ReadOnly = true;
            this.Formulas.Resizable = System.Windows.Forms.DataGridViewTriState.False;
            this.Formulas.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable;
            // 
            // btnBuild
            // 
            this.btnBuild.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnBuild.Location = new System.Drawing.Point(676, 796);
            this.btnBuild.Margin = new System.Windows.Forms.Padding(2);
            this.btnBuild.Name = "btnBuild";
            this.btnBuild.Size = new System.Drawing.Size(90, 27);
            this.btnBuild.TabIndex = 8;
            this.btnBuild.Text = "&Build";
            this.btnBuild.UseVisualStyleBackColor = true;
            this.btnBuild.Click += new System.EventHandler(this.btnBuild_Click);
            // 
            // btnUpload
            // 
            this.btnUpload.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnUpload.Location = new System.Drawing.Point(676, 771);
            this.btnUpload.Margin = new System.Windows.Forms.Padding(2);
            this.btnUpload.Name = "btnUpload";
            this.btnUpload.Size = new System.Drawing.Size(90, 27);
            this.btnUpload.TabIndex = 9;
            this.btnUpload.Text = "&Upload";
            this.btnUpload.UseVisualStyleBackColor = true;
            this.btnUpload.Click += new System.EventHandler(this.btnUpload_Click);
            // 
            // AITranscript
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(800, 846);
            this.Controls.Add(this.btnUpload);
            this.Controls.Add(this.btnBuild);
            this.Controls.Add(this.grdConversation);
            this.Controls.Add(this.txtMessage);
            this.Controls.Add(this.btnSubmit);
            this.Name = "AITranscript";
            this.Text = "AITranscript";
            ((System.ComponentModel.ISupportInitialize)(this.grdConversation)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
