using System;
using System.Linq;
using System.Windows.Forms;
using System.Windows.Threading;
using FenbeRo;
using Xunit;

namespace Amy.Tests
{
    public class DialogTests
    {
        [Fact]
        public void AITestAndAITranscriptOpenWithAProject()
        {
            AIWrapperFactory.SetAPIKey(LLMToUse.Claude, "test-key");
            IProject project = new ModelMaker.Models.Project();

            // made as the ribbon's LaunchGPTCommand makes them: by name, with its arguments (029 MainWindowViewModel.launchAmy)
            Func<IProject> currentProject = () => project;
            Func<string, bool> isValid = s => true;
            Func<string, IProject> loadComponent = project.LoadComponentInternal;
            using (var chat = (AITest)Activator.CreateInstance(Type.GetType("Amy.AITest, Amy"), Dispatcher.CurrentDispatcher, currentProject, null, isValid, Enum.Parse(Type.GetType("Amy.AmyType, Amy"), "EditModel"), loadComponent))
            {
                chat.Show();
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
    }
}
