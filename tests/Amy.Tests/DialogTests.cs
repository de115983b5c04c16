/*
 * Drives the Amy chat windows, AITest and AITranscript, as a user would: each test shows a form,
 * fills its controls, presses its buttons with PerformClick and reads the result from the
 * grdConversation grid. The first test builds both forms by type name on the current thread. The
 * other two run their form on the separate UI thread that ModelTests.onUiThread pumps. Replies
 * come from the shared language model server, whose queued replies and recorded requests let a
 * test check both what was shown and what was sent.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Windows.Threading;
using FenbeRo;
using Xunit;

namespace Amy.Tests
{
    /// <summary>
    /// Tests in one xUnit collection share a single ServerFixture and do not run in parallel with
    /// each other, so queued replies and request counts are not mixed between tests.
    /// </summary>
    [Collection("server")]
    public class DialogTests
    {
        /// <summary>
        /// Answers with the replies queued by AddReplies and keeps each request in Requests, so a
        /// test can count how many requests a step made.
        /// </summary>
        readonly LanguageModelServer.Server server;

        public DialogTests(ServerFixture fixture) { server = fixture.Server; }

        [Fact]
        public void AITestAndAITranscriptOpenWithAProject()
        {
            AIWrapperFactory.SetAPIKey(LLMToUse.Claude, "test-key");
            IProject project = new ModelMaker.Models.Project();

            // made as the ribbon's LaunchGPTCommand makes them: by name, with its arguments (029 MainWindowViewModel.launchAmy)
            Func<IProject> currentProject = () => project;
            Func<string, bool> isValid = s => true;
            Func<string, IProject> loadComponent = project.LoadComponentInternal;
            // Type.GetType with an assembly-qualified name and Enum.Parse reach AITest and AmyType
            // by name. The arguments are, in order, the dispatcher, the project getter, a null,
            // the formula check, the AmyType and the component loader.
            using (var chat = (AITest)Activator.CreateInstance(Type.GetType("Amy.AITest, Amy"), Dispatcher.CurrentDispatcher, currentProject, null, isValid, Enum.Parse(Type.GetType("Amy.AmyType, Amy"), "EditModel"), loadComponent))
            {
                chat.Show();
                // Lets the form handle its pending messages, so whatever showing it puts into the
                // grid is there before the grid is read.
                Application.DoEvents();
                var grid = (DataGridView)chat.Controls.Find("grdConversation", true).Single();
                // the model goes into the conversation without a request, and Amy says so
                Assert.Equal("Thanks, I'm analyzing that model now. Please let me know what changes you want to it.", grid.Rows[0].Cells[1].Value);
                Assert.NotNull(chat.Icon);
            }

            using (var transcript = (AITranscript)Activator.CreateInstance(Type.GetType("Amy.AITranscript, Amy"), Dispatcher.CurrentDispatcher, currentProject, null, isValid, loadComponent))
            {
                transcript.Show();
                Application.DoEvents();
                Assert.True(transcript.Controls.Find("txtMessage", true).Single().Enabled);
            }
        }

        [Fact]
        public void CompleteLongReplyIsNotContinued()
        {
            // AITest's chat with Claude: a finished reply with as many characters as the limit has tokens
            IProject project = new ModelMaker.Models.Project();
            AIWrapperFactory.SetAPIKey(LLMToUse.Claude, "test-key");
            // Each copy of the sentence is 30 characters plus a joining space, so the reply has
            // more characters than ClaudeMaxTokens. With a limit of 300, for example, it is 11
            // copies: 11 × 30 + 10 = 340 characters.
            string reply = string.Join(" ", Enumerable.Repeat("[Revenue] = [Sales] * [Price].", ModelMakerOptions.ClaudeMaxTokens / 30 + 1));
            server.AddReplies(reply);
            int before = server.Requests.Count;
            AITest chat = null;
            DataGridView grid = null;
            ModelTests.onUiThread(() =>
            {
                chat = new AITest(Dispatcher.CurrentDispatcher, () => project, null, s => true, AmyType.EditModel, project.LoadComponentInternal);
                chat.Show();
                grid = (DataGridView)chat.Controls.Find("grdConversation", true).Single();
                chat.Controls.Find("txtMessage", true).Single().Text = "How is revenue worked out?";
                // Mono's WinForms context posts to the thread that first made one, which may be another test's: the awaits go on on the pool
                var context = System.Threading.SynchronizationContext.Current;
                System.Threading.SynchronizationContext.SetSynchronizationContext(null);
                ((Button)chat.Controls.Find("btnSubmit", true).Single()).PerformClick();
                System.Threading.SynchronizationContext.SetSynchronizationContext(context);
            }, 30);
            string shown = null;
            // Polls up to 100 times, 100 ms apart, and pumps the form's messages on the UI thread
            // each time, until a third row holds the reply in its second column.
            for (int i = 0; i < 100 && shown == null; i++) { System.Threading.Thread.Sleep(100); ModelTests.onUiThread(() => { Application.DoEvents(); shown = grid.Rows.Count > 2 ? (string)grid.Rows[2].Cells[1].Value : null; }, 30); }
            ModelTests.onUiThread(() => chat.Dispose(), 30);

            Assert.Equal(reply, shown.Trim());
            // Exactly one new request shows that the long but finished reply was shown as it came,
            // without a follow-up request to continue it.
            Assert.Equal(before + 1, server.Requests.Count);
        }

        [Fact]
        public void UploadedDocumentIsAnsweredWithTheOpenAIWrapper()
        {
            string document = Path.Combine(Path.GetTempPath(), "amy-doc-" + Guid.NewGuid().ToString("N") + ".txt");
            File.WriteAllText(document, "Widgets cost 5 dollars each.");
            IProject project = new ModelMaker.Models.Project();
            AIWrapperFactory.SetAPIKey(LLMToUse.GPT4Turbo, "test-key"); // the default setting
            server.AddReplies("[Widget cost] = 5 {USD} constant");
            string answer = null;
            // Mono's file dialog opens on the desktop when the folder it remembers is gone, and hangs on Open without one
            Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.Desktop));

            // AITranscript on the UI thread: the question typed, Upload pressed, the document picked in the file dialog
            ModelTests.onUiThread(() =>
            {
                using (var transcript = new AITranscript(Dispatcher.CurrentDispatcher, () => project, null, s => true, project.LoadComponentInternal))
                using (var timer = new Timer { Interval = 50 })
                {
                    // The upload's file dialog is modal, so PerformClick on Upload does not return
                    // until the dialog closes. This timer ticks inside the dialog's message loop,
                    // finds the dialog and answers it.
                    timer.Tick += (s, e) =>
                    {
                        Form dialog = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Modal && f.Visible);
                        if (dialog == null) return;
                        // Stopped before the dialog is filled, so a later tick does not act on it
                        // again.
                        timer.Stop();
                        // The exact type check skips ComboBox subclasses; the editable drop-down
                        // box takes the file path.
                        dialog.Controls.OfType<ComboBox>().First(c => c.GetType() == typeof(ComboBox) && c.DropDownStyle == ComboBoxStyle.DropDown).Text = document;
                        dialog.Controls.OfType<Button>().Single(b => b.Text == "Open").PerformClick();
                    };
                    timer.Start();
                    transcript.Show();
                    transcript.Controls.Find("txtMessage", true).Single().Text = "What do widgets cost?";
                    ((Button)transcript.Controls.Find("btnUpload", true).Single()).PerformClick();
                    var grid = (DataGridView)transcript.Controls.Find("grdConversation", true).Single();
                    answer = (string)grid.Rows[grid.Rows.Count - 1].Cells[0].Value;
                }
            }, 150);

            Assert.Equal("[Widget cost] = 5 {USD} constant", answer.Trim());
            // The last request must carry the document's text, which shows that the upload sent
            // the file's contents and not only the question.
            Assert.Contains("Widgets cost 5 dollars each.", server.Requests.Last());
        }
    }
}
