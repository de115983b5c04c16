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

            using (var chat = new AITest(Dispatcher.CurrentDispatcher, () => project, null, s => true, AmyType.EditModel, null))
            {
                chat.Show();
                Application.DoEvents();
                var grid = (DataGridView)chat.Controls.Find("grdConversation", true).Single();
                // the model goes into the conversation without a request, and Amy says so
                Assert.Equal("Thanks, I'm analyzing that model now. Please let me know what changes you want to it.", grid.Rows[0].Cells[1].Value);
                Assert.NotNull(chat.Icon);
            }

            using (var transcript = new AITranscript(Dispatcher.CurrentDispatcher, () => project, null, s => true, null))
            {
                transcript.Show();
                Application.DoEvents();
                Assert.True(transcript.Controls.Find("txtMessage", true).Single().Enabled);
            }
        }
    }
}
