/*
 * Runs a chat window in which the user talks to an AI wrapper made by AIWrapperFactory, with each
 * exchange shown as a row in a two-column grid. Typed or dictated text goes through
 * addResponseToGrid, which locks the input controls and calls addResponseToUsrMessage to fetch a
 * reply. That method asks for continuations when a reply was cut off, and the reply is then added
 * as a grid row. Loading the form seeds the wrapper's conversation according to its AmyType, and
 * uploads add document text as user input. Context-menu items act on the row last clicked in the
 * Message column, or export the whole transcript.
 */
using Microsoft.CognitiveServices.Speech;
using FenbeRo;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Windows.Threading;

namespace Amy
{
	/// <summary>
	/// Result of one request to the model: the reply text, and whether that text is an error
	/// message rather than a reply.
	/// </summary>
	internal class LLMResponse
	{
		internal LLMResponse(string text, bool error)
		{
			Text = text;
			Error = error;
			// Building an error response passes its text to Telemetry.SubmitIssue, so the error
			// paths in addResponseToUsrMessage need no separate reporting call.
			if (error)
			{
				Telemetry.SubmitIssue("Problem with Amy: " + text);
			}
		}

		internal string Text { get; }
		internal bool Error { get; }
	}
	[Microsoft.VisualBasic.CompilerServices.DesignerGenerated]
	public partial class AITest : Form
	{
	    /// <summary>
	    /// Created once in the constructor from the AmyType; this form reads the conversation, the
	    /// running cost and the stop reason of the last reply from it.
	    /// </summary>
	    private AmyWrapperBase _amyWrapper;
		private readonly Dispatcher uIDispatcher;
		/// <summary>
		/// Invoked at each use, so each handler gets the project that is current at that moment
		/// rather than one captured at construction.
		/// </summary>
		Func<IProject> _project;
		readonly ModelMaker.MainScreen mainScreen;
		readonly Func<string, bool> isValidOBXFormula;

		/// <summary>
		/// Greatest continuation depth checked by responseTooBig.
		/// </summary>
		const int _maxResponseStackSize = 3;

		/// <summary>
		/// Index of the grid row that addTextToCurrentAmyRow appends streamed completion text to.
		/// </summary>
		int _currentRowNo;
		/// <summary>
		/// Row of the last mouse-up in the Message column; while it is -1, the copy menu items do
		/// nothing.
		/// </summary>
		int _rowOfLastResponseCellClicked = -1;
		/// <summary>
		/// Upper limit, in characters, on a message or an uploaded document; longer input is
		/// refused with a message instead of being sent.
		/// </summary>
		int _maxLength = 400_000;

		/// <summary>
		/// Set only in setMicButtonText, so it follows the button state; addResponseToGrid reads it
		/// to pause and resume recognition around a request.
		/// </summary>
		bool _microphoneOn;
		/// <summary>
		/// Stays null when the speech library can't be loaded; the mic button is then disabled, and
		/// it is re-enabled only if this is non-null.
		/// </summary>
		SpeechConfig _speechConfig;
		SpeechRecognizer _speechRecognizer;

		public AITest( 
			Dispatcher UIDispatcher, 
			Func<IProject> project, 
			ModelMaker.MainScreen mainScreen,
			Func<string, bool> IsValidOBXFormula,
			AmyType amyType,
			Func<string,IProject> loadComponentInternal)
		{
			InitializeComponent();
			// Null arguments are rejected here because later handlers invoke the dispatcher and
			// the project accessor without checks.
			uIDispatcher = UIDispatcher ?? throw new ArgumentNullException(nameof(UIDispatcher));
			this._project = project ?? throw new ArgumentNullException(nameof(project));
			this.mainScreen = mainScreen;
			isValidOBXFormula = IsValidOBXFormula;
			// Failed assembly lookups are retried from this assembly's folder; the finalizer
			// removes the handler.
			AppDomain.CurrentDomain.AssemblyResolve += CurrentDomain_AssemblyResolve;

			_amyWrapper = AIWrapperFactory.AI(amyType, loadComponentInternal);

			// A missing native speech library shows up as DllNotFoundException; the form keeps
			// working, just without the microphone.
			try
			{
				_speechConfig = SpeechConfig.FromSubscription("YOUR_SPEECH_SUBSCRIPTION_KEY", "westeurope");
			}
			catch (DllNotFoundException)
			{
				btnMic.Enabled = false;
			}
			// The wrapper raises these events to pull in the current project or a chosen document,
			// and each handler fills e.Text.
			_amyWrapper.CurrentProjectRequested += _amyWrapper_CurrentProjectRequested;
			_amyWrapper.UploadRequested += _amyWrapper_UploadRequested;
			// Custom painting formats tagged replies, and mouse-up records which reply the context
			// menu should act on.
			grdConversation.CellPainting += GrdConversation_CellPainting;
			grdConversation.CellMouseUp += GrdConversation_CellMouseUp;
		}

		private void _amyWrapper_NewCompletionText(object sender, CompletionTextEventArgs e)
		{
			// Completion text is marshalled through Invoke before it touches the grid.
			grdConversation.Invoke(new Action<string>(addTextToCurrentAmyRow), e.Text);
		}

		private void addTextToCurrentAmyRow(string additionalText)
		{
			var cell = grdConversation.Rows[_currentRowNo].Cells[1];
			// Appends to the existing cell text, so the row at _currentRowNo must already exist
			// and hold a non-null value.
			string currentText = cell.Value.ToString();
			cell.Value = currentText + additionalText;
		}

		private void GrdConversation_CellMouseUp(object sender, DataGridViewCellMouseEventArgs e)
		{
			// Check if the right column was clicked
			if (e.ColumnIndex == 1) // Adjust this index if the column index changes
			{
				_rowOfLastResponseCellClicked = e.RowIndex;
			}
		}

		private void GrdConversation_CellPainting(object sender, DataGridViewCellPaintingEventArgs e)
		{
			if (e.ColumnIndex == 1 && e.RowIndex >= 0)
			{
				// Painting is claimed before the split so the background is drawn once; it is
				// handed back to the default painter when nothing needs formatting.
				e.Handled = true;
				e.PaintBackground(e.ClipBounds, true);
				string[] opentagsEtc = new string[] { "<f>", "</f>", "<r>", "</r>" };
				// Splitting on the four tags gives alternating parts: for "Use <f>A=B</f> here"
				// the parts are "Use ", "A=B" and " here".
				string[] texts = e.FormattedValue.ToString().Split(opentagsEtc, StringSplitOptions.RemoveEmptyEntries);
				// A single part means the tags, if any, split off only empty pieces, so the
				// default painter draws the cell with wrapping.
				if (texts.Length == 1)
				{
					// it's a simple prompt, draw normally
					e.Handled = false;
					return;
				}
				// Parts are stacked downward from the cell's top-left corner, and MeasureString
				// wraps each one to the cell width.
				PointF point = new PointF( (float)e.CellBounds.X, (float)e.CellBounds.Y);
				bool isBold = false;
				foreach (string text in texts)
				{
					// Even-indexed parts are drawn in regular black and odd-indexed parts in bold
					// sea green; in the example above, "A=B" is the bold one.
					FontStyle fontStyle = isBold ? FontStyle.Bold : FontStyle.Regular;
					Color color = isBold ? Color.SeaGreen : Color.Black;
					// A font and a brush are created for each part and disposed as soon as it is
					// drawn.
					using (Font font = new Font(e.CellStyle.Font, fontStyle))
					{
						using (Brush brush = new SolidBrush(color))
						{
							SizeF textSize = e.Graphics.MeasureString(text, font, e.CellBounds.Width);
							RectangleF textRect = new RectangleF(point, textSize);
							e.Graphics.DrawString(text, font, brush, textRect);
							point.Y += textSize.Height; // Adjust for the height of the rendered text
							isBold = !isBold; // Toggle boldness for the next part
						}
					}
				}
			}
		}

		~AITest()
		{
			AppDomain.CurrentDomain.AssemblyResolve -= CurrentDomain_AssemblyResolve;
		}

		private System.Reflection.Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
		{
			#region local dlls
			var assemblyName = args.Name.Split(',')[0];
			var assemblyPath = Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), assemblyName + ".dll");
			try
			{
				return System.Reflection.Assembly.LoadFrom(assemblyPath);
			}
			catch (Exception)
			{
				// Returning null lets the runtime report the load failure as usual instead of this
				// handler throwing.
				return null;
			}
			#endregion
		}
		private void _amyWrapper_UploadRequested(object sender, UploadFileOrProjectEventArgs e)
		{
			// Asks the user to pick a file and hands its text back to the wrapper through the
			// event args.
			e.Text = TextConverter.GetTextFromDoc(getUploadFilePath());
		}

		private void _amyWrapper_CurrentProjectRequested(object sender, UploadFileOrProjectEventArgs e)
		{
			// The second argument is false here, whereas loading the form passes true.
			e.Text = TextConverter.amyVersion(_project.Invoke(), false);
		}

		private async void AITEst_Load(object sender, EventArgs e)
		{
			// The greeting goes into the wrapper's conversation for every type, but only the
			// transcript and document types also show it in the grid.
			_amyWrapper.AppendResponse(_amyWrapper.InitialAmyGreeting);
			switch (_amyWrapper.AmyType)
			{
				case AmyType.FromTranscript:
					updateGrdConversationAmy(_amyWrapper.InitialAmyGreeting);
					break;
				case AmyType.FromDocument:
					updateGrdConversationAmy(_amyWrapper.InitialAmyGreeting);
					break;
				// The model text and a scripted reply are stored without making a request; the
				// grid shows only the reply.
				case AmyType.EditModel:
					var text = TextConverter.amyVersion(_project.Invoke(), true);
					_amyWrapper.AppendUserInput("Here is a model I want to improve. Please review it carefully and be ready to suggest new formulas, or changes to the formulas: \n" + text, false);
					_amyWrapper.AppendResponse("Thanks, I'm analyzing that model now. Please let me know what changes you want to it.");
					updateGrdConversationAmy("Thanks, I'm analyzing that model now. Please let me know what changes you want to it.");
					break;
				// Unlike EditModel, the model text is sent as a real request here, and the model's
				// reply is added to the grid.
				case AmyType.AnalyseModel:
					string text1 = TextConverter.amyVersion(_project.Invoke(), true);
					updateGrdConversationAmy("Thanks, I'm reviewing that model now");
					await addResponseToGrid("Here is a model to analyze. Please review it carefully and be ready to answer questions about it. \n" + text1, false, new System.Text.StringBuilder());
					break;
				// An AmyType other than the four handled above throws here.
				default:
					throw new InvalidOperationException();
			}
		}
		/// <summary>
		/// Grid has 2 columns: Author and Message.
		/// We add a new row to the grid for the user's message.
		/// Then we add a row to the grid for the response from Amy
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private async void btnSubmit_Click(object sender, EventArgs e)
		{
			string message = txtMessage.Text;
			// The user's text is shown at once; the input box is cleared only after the reply, in
			// the finally block of addResponseToGrid.
			grdConversation.Rows.Add(new object[] { res.Human, message });
			await addResponseToGrid(message, false, new System.Text.StringBuilder());
		}

		private async Task addResponseToGrid(string message, bool IsDocument, StringBuilder stringBuilder)
		{
			try
			{
				// Input controls are disabled while the request runs, so a second message can't
				// start before the first finishes.
				this.UseWaitCursor = true;
				this.Text = "Processing...";
				btnSubmit.Enabled = false;
				txtMessage.Enabled = false;
				btnUpload1.Enabled = false;
				btnUpload.Enabled = false;
				btnMic.Enabled = false;
				// Dictation is stopped for the request and restarted in the finally block, while
				// the box is disabled.
				if (_microphoneOn && _speechRecognizer != null)
				{
					_speechRecognizer.StopContinuousRecognitionAsync();
				}
				// Depth 0 starts the continuation chain, and the StringBuilder collects every part
				// of the reply.
				LLMResponse resp = await addResponseToUsrMessage(message, IsDocument, stringBuilder, 0);
				if (resp.Error)
				{
					grdConversation.BeginInvoke(new MethodInvoker(() =>
					{
						grdConversation.Rows.Add(new object[] { res.Amy, resp.Text });
					}));
					return;
				}

				grdConversation.BeginInvoke(new MethodInvoker(() =>
				{
					grdConversation.Rows.Add(new object[] { res.Amy, resp.Text });
				}));

			}
			finally
			{
				// Runs whether the request succeeded, failed or threw; the title then shows the
				// running cost, so a CostSoFar of 0.1234 appears as "$0.12".
				BeginInvoke(new MethodInvoker(() =>
				{
					btnSubmit.Enabled = true;
					txtMessage.Enabled = true;
					btnUpload1.Enabled = true;
					btnUpload.Enabled = true;
					btnMic.Enabled = _speechConfig != null;
					this.Text = "Amy: Cost so far is $" + _amyWrapper.CostSoFar.ToString("F2");
					txtMessage.Text = "";
					if (_microphoneOn && _speechRecognizer != null)
					{
						_speechRecognizer.StartContinuousRecognitionAsync();
					}
					this.UseWaitCursor = false;
				}));
			}
		}

		private async Task<LLMResponse> addResponseToUsrMessage(string message, bool IsDocument, System.Text.StringBuilder stringBuilder, int stackSize)
		{
			// For example, a 400,001-character message is refused without any request and comes
			// back marked as an error.
			if (message.Length > _maxLength)
			{
				return new LLMResponse("Sorry that file is too large for me to process.", true);
			}
			try
			{
				var response = await _amyWrapper.GetResponse(message, IsDocument);

				// Costs are updated after every request, so continuation requests are counted too.
				_amyWrapper.UpdateCosts();
				// Each part is added as its own line, so the final text is all the parts joined by
				// line breaks.
				stringBuilder.AppendLine(response);
				if (responseTooBig(response, stackSize))
				{
					// The same StringBuilder is passed on, so the continued text is joined to
					// everything received so far.
					return await addResponseToUsrMessage("Please continue and write the rest of that response.", false, stringBuilder, stackSize + 1);
				}
				return new LLMResponse(stringBuilder.ToString(), false);
			}
			catch (Exception ex)
			{
				// Only an AggregateException whose inner message mentions "maximum context" gets
				// the specific reply; any other failure gets the generic one.
				if (ex is AggregateException aex)
				{                    
                    if (aex.InnerException != null)
                    {
						if (aex.InnerException.Message.Contains("maximum context"))
						{
							return new LLMResponse("Sorry, that file is too large for me to process. You need to close the Amy window and start again.", true);
						}
					}
				}
				return new LLMResponse("Sorry, there was a technical issue. Please can you ask your question again?", true);
			}
		}

		private bool responseTooBig(string response, int responseStackSize)
		{
			// Continuation is asked for only while the depth is 0 to 3, so one user message makes
			// at most five requests. Only a reply that the service cut off at MaxResponseTokens
			// (stop reason "max_tokens") triggers another request.
			return (responseStackSize <= _maxResponseStackSize && _amyWrapper.LastResponseCode == "max_tokens");
		}


		private string getUploadFilePath()
		{
			// FilterIndex is 1-based, so PDF is the filter selected when the dialog opens.
			OpenFileDialog ofd = new OpenFileDialog
			{
				Title = "Select a PDF or Word document",
				CheckFileExists = true,
				CheckPathExists = true,
				DefaultExt = "pdf",
				Filter = "PDF files (*.pdf)|*.pdf|Word files (*.docx)|*.docx|Text files (*.txt)|*.txt|"
				               + "All files (*.*)|*.*",
				FilterIndex = 1,
				RestoreDirectory = true,
				ReadOnlyChecked = true,
				ShowReadOnly = true
			};

			if (ofd.ShowDialog() == DialogResult.OK)
			{
				return ofd.FileName;
			}
			// Null means the dialog was cancelled.
			return null;
		}

		private async void btnUpload1_Click(object sender, EventArgs e)
		{
			string filePath = getUploadFilePath();
			if (string.IsNullOrEmpty(filePath))//canceled
			{
				return;
			}
			// The length limit is checked before the conversation is changed in any way.
			string docText = TextConverter.GetTextFromDoc(filePath);
			if (docText.Length > _maxLength)
			{
				grdConversation.Rows.Add(new object[] { res.Amy, "Sorry that document is too large for me to analyze." });
				return;
			}
			// The document is stored as user input with a scripted acknowledgement, then a fixed
			// request asks the model for a summary.
			_amyWrapper.RemoveLastUpload();
			_amyWrapper.AppendUserInput(docText, true);
			_amyWrapper.AppendResponse("Thanks. I'm reviewing that now.");
			grdConversation.Rows.Add(new object[] { res.Amy, "Thanks. I'm reviewing that now." });
			await addResponseToGrid("Please summarize the document for me.", false, new System.Text.StringBuilder());
		}

		private void updateGrdConversationUser(string text)
		{
			// When called off the UI thread, the method calls itself again on that thread through
			// Invoke.
			if (grdConversation.InvokeRequired)
			{
				grdConversation.Invoke(new Action<string>(updateGrdConversationUser), text);
			}
			else
			{
				grdConversation.Rows.Add(new object[] { res.Human, text });
			}
			// Scrolls the grid so the newest row is visible.
			grdConversation.FirstDisplayedScrollingRowIndex = grdConversation.Rows.Count - 1;
		}

		private void updateGrdConversationAmy(string text)
		{
			if (grdConversation.InvokeRequired)
			{
				grdConversation.Invoke(new Action<string>(updateGrdConversationAmy), text);
			}
			else
			{
				grdConversation.Rows.Add(new object[] { res.Amy, text });
			}
			grdConversation.FirstDisplayedScrollingRowIndex = grdConversation.Rows.Count - 1;
		}

		private void mnuCopyText_Click(object sender, EventArgs e)
		{
			if (_rowOfLastResponseCellClicked >= 0)
			{
				Clipboard.SetText(grdConversation.Rows[_rowOfLastResponseCellClicked].Cells[1].Value.ToString());
			}
		}

		private void mnuCopyFormulas_Click(object sender, EventArgs e)
		{
			if (_rowOfLastResponseCellClicked >= 0)
			{
				string text = grdConversation.Rows[_rowOfLastResponseCellClicked].Cells[1].Value.ToString();
				// Formulas and then reports are taken from the same reply text and added to the
				// current project through the UI dispatcher.
				TextConverter.AddFormulasToModel(text, mainScreen, _project.Invoke(), uIDispatcher, isValidOBXFormula, true);
				TextConverter.AddReportsToModel(text, uIDispatcher, _project.Invoke(), mainScreen, isValidOBXFormula);
				if (ModelMakerOptions.AutoCreatePreviewForNewModel)
				{
					// The preview runs on a worker task that waits on the dispatcher, so this
					// click handler returns without waiting for it.
					Task previewTask = new Task(() =>
					{
						uIDispatcher.InvokeAndWait(() =>
						{
							TextConverter.PreviewCurrentModel(mainScreen, false);
						});
					});
					previewTask.Start();
				}
				updateGrdConversationAmy("I'm adding those formulas to the Calmeto model");
			}
		}
		/// <summary>
		/// Starts or stops the speech recogition that adds text to the end of the typed text in txtMessage
		/// based on the state of _microphoneOn. Sets the text on the button to reflect the new state.
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private async void btnMic_Click(object sender, EventArgs e)
		{
			if (_microphoneOn)
			{
				await _speechRecognizer.StopContinuousRecognitionAsync();
				// The button text and _microphoneOn change only after the stop has completed.
				btnMic.Invoke(new Action<bool>(setMicButtonText), false);
			}
			else
			{
				// Each start creates a new recognizer and attaches its handlers.
				_speechRecognizer = new SpeechRecognizer(_speechConfig);
				_speechRecognizer.Recognizing += _speechRecognizer_Recognizing;
				_speechRecognizer.Recognized += _speechRecognizer_Recognized;
				await _speechRecognizer.StartContinuousRecognitionAsync();
				btnMic.Invoke(new Action<bool>(setMicButtonText), true);
			}
		}

		private void setMicButtonText(bool micOn)
		{
			if (micOn)
			{
				btnMic.Text = "Mic on";
				btnMic.BackColor = Color.LightGreen;
				txtMessage.Focus();
			}
			else
			{
				btnMic.Text = "Mic off";
				btnMic.BackColor = Color.White;
				txtMessage.Focus();
			}
			_microphoneOn = micOn;
		}

		/// <summary>
		/// Adds what the user says to the text in txtMessage
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void _speechRecognizer_Recognized(object sender, SpeechRecognitionEventArgs e)
		{
			// Only final results with recognized speech are added; the Recognizing handler ignores
			// partial results.
			if (e.Result.Reason == ResultReason.RecognizedSpeech)
			{
				// Recognizer events are not raised by the form, so the text box is updated through
				// Invoke.
				txtMessage.Invoke(new Action<string>(appendText), e.Result.Text);
			}
		}

		private void appendText(string newText)
		{
			// Text is appended with no separator, so consecutive phrases are joined end to end.
			txtMessage.Text += newText;
		}

		private void _speechRecognizer_Recognizing(object sender, SpeechRecognitionEventArgs e)
		{
		}

		private void exportTranscriptToFileToolStripMenuItem_Click(object sender, EventArgs e)
		{
			SaveFileDialog saveFileDialog = new SaveFileDialog();
			saveFileDialog.Filter = "Text Files (*.txt)|*.txt"; // Only allow.txt files
			saveFileDialog.Title = "Save the Transcript as a Text File";

			if (saveFileDialog.ShowDialog() == DialogResult.OK)
			{
				// Open stream and write each Message in the column to the file
				using (StreamWriter sw = new StreamWriter(saveFileDialog.FileName))
				{
					foreach (DataGridViewRow row in grdConversation.Rows)
					{
						if (!row.IsNewRow) // Check if it's not the new row placeholder
						{
							// Only the Message column is written, followed by a blank line, so the
							// file does not record who wrote each entry.
							sw.WriteLine(row.Cells[1].Value.ToString());
							sw.WriteLine(); // Add empty line for better readability
						}
					}
				}
			}
		}

		private async void btnDrillDown_Click(object sender, EventArgs e)
		{
			// Takes the formulas in the previous reply and collects the distinct bracketed names
			// on their right-hand sides; nothing is sent if there are none.
			List<string> formulaArgumentNames = formulaArguments(TextConverter.GetFormulas(_amyWrapper.PreviousResponse()));
			if (formulaArgumentNames.Any())
			{
				string request = "Please provide a formula for each of these items, if you have enough information to do so. If you don't, please tell me rather than guessing. Here is the list of items: " + String.Join(", ", formulaArgumentNames);
				grdConversation.Rows.Add(new object[] { res.Amy, "I'm reviewing the information provided to see if I can give more detail on those formulas." });
				await addResponseToGrid(request, false, new System.Text.StringBuilder());
			}
		}

		private static List<string> formulaArguments(List<string> inputList)
		{
			string regexPattern = @"\[([^\]]+)\]";
			HashSet<string> uniqueBracketContents = new HashSet<string>();
			foreach (string item in inputList)
			{
				// Each item is read as "name = expression" and only the text after the first '='
				// is searched; "Profit = [Revenue] - [Cost] + [Revenue]" yields Revenue and Cost
				// once each.
				foreach (Match match in Regex.Matches(item.Split('=')[1], regexPattern))
				{
					uniqueBracketContents.Add(match.Groups[1].Value);
				}
			}

			return uniqueBracketContents.ToList();
		}


		/// <summary>
		/// <see cref="AmyWrapperBase.ConversationSoFar"/>
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void btnDebug_Click(object sender, EventArgs e)
		{
			try
			{
				// Copies the full conversation; if copying fails, the exception is swallowed and
				// only breaks into a debugger when one is attached.
				Clipboard.SetText(_amyWrapper.ConversationSoFar());
				MessageBox.Show("Copied the complete prompt to the clipboard");
			}
			catch (Exception)
			{
				if (Debugger.IsAttached)
				{
					Debugger.Break();
				}
			}
		}
	}
}
