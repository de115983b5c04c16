using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Threading;
using System.Windows.Threading;
using ComponentSuggester;
using FenbeRo;
using ModelMaker;
using ModelMaker.Models;
using Xunit;

namespace Amy.Tests
{
    /// <summary>
    /// Amy's edits of a model made in the test, handed to a UI dispatcher on its own thread as the dialogs do.
    /// </summary>
    [Collection("server")]
    public class ModelTests
    {
        readonly LanguageModelServer.Server server;

        public ModelTests(ServerFixture fixture) { server = fixture.Server; }

        static Project newProject()
        {
            UIGlobals.SuppressAlerts = true;
            var project = new Project(NodeFactory.Instance);
            project.EnsurePredefinedNodes();
            project.Reset(true);
            return project;
        }

        static IEquationNode item(IProject project, string name) => project.EquationNodes().Single(n => n.Name == name);

        /// <summary>A UI thread of its own, pumping its dispatcher, for the edits the dialogs hand to it.</summary>
        internal static readonly Lazy<Dispatcher> ui = new Lazy<Dispatcher>(() =>
        {
            Dispatcher dispatcher = null;
            using (var ready = new ManualResetEventSlim())
            {
                new Thread(() => { dispatcher = Dispatcher.CurrentDispatcher; ready.Set(); Dispatcher.Run(); }) { IsBackground = true }.Start();
                ready.Wait();
            }
            return dispatcher;
        });

        /// <summary>Runs the action on the UI thread, as a click runs there, and waits for it at most the given seconds.</summary>
        internal static void onUiThread(Action action, int seconds)
        {
            Exception error = null;
            using (var done = new ManualResetEventSlim())
            {
                ui.Value.BeginInvoke(DispatcherPriority.Normal, new Action(() => { try { action(); } catch (Exception e) { error = e; } finally { done.Set(); } }));
                Assert.True(done.Wait(seconds * 1000), "the UI thread does not go on");
            }
            if (error != null) throw new TargetInvocationException(error);
        }

        [Fact]
        public void SendFormulasToModelPutsTheRepliedFormulasAndReportIntoTheProject()
        {
            IProject project = newProject();
            IEquationNode price = project.AddNewVariable();
            price.Name = "Price";
            price.EquationLocal = "[Unit cost] * 1.2";
            AIWrapperFactory.SetAPIKey(LLMToUse.Claude, "test-key");
            server.AddReplies("Revenue is volume times price:\n<s>Revenue model.Drivers</s>\n<f>[Revenue] = [Volume] * [Price] {$}</f>\n<f>[Volume] = 100 {unit} constant</f>\n<f>[Price] = 12</f>\n" +
                "<s>Income statement</s>\n<r>\n<h>Sales</h>\nRevenue\nCosts\n<t>Profit</t>\n</r>");
            string reply = AIWrapperFactory.AI(AmyType.EditModel, null).GetResponse("How is revenue worked out?", false).Result;

            // the chat on the UI thread, as the ribbon opens it: the reply's cell clicked, "Send formulas to model" chosen
            onUiThread(() =>
            {
                using (var chat = new AITest(Dispatcher.CurrentDispatcher, () => project, null, NativeParser.IsValidOBXFormula, AmyType.EditModel, project.LoadComponentInternal))
                {
                    var grid = (System.Windows.Forms.DataGridView)chat.Controls.Find("grdConversation", true).Single();
                    grid.Rows.Add(new object[] { null, reply });
                    typeof(System.Windows.Forms.DataGridView).GetMethod("OnCellMouseUp", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(grid,
                        new object[] { new System.Windows.Forms.DataGridViewCellMouseEventArgs(1, 0, 5, 5, new System.Windows.Forms.MouseEventArgs(System.Windows.Forms.MouseButtons.Right, 1, 5, 5, 0)) });
                    grid.Columns[1].ContextMenuStrip.Items.Cast<System.Windows.Forms.ToolStripItem>().Single(i => i.Text == "Send formulas to model").PerformClick();
                }
            }, 30);
            // the formulas follow on the UI thread
            bool added = false;
            for (int i = 0; i < 100 && !added; i++) { Thread.Sleep(100); onUiThread(() => added = project.EquationNodes().Any(n => n.Name == "Volume"), 30); }

            Assert.Equal("[Volume] * [Price]", item(project, "Revenue").EquationLocal);
            Assert.Equal("$", item(project, "Revenue").Units.ToString());
            Assert.Equal("100", item(project, "Volume").EquationLocal);
            Assert.True(item(project, "Volume").IsConstant);
            Assert.Equal("Drivers", item(project, "Revenue").Group.Name);
            Assert.Equal("Revenue model", item(project, "Revenue").Group.Group.Name);
            // the chat sends its formulas over the ones the model has
            Assert.Equal("12", item(project, "Price").EquationLocal);
            // the report: a heading, the item the formulas write, a new item for an unknown name, a total
            IReport report = project.Reports.Single(r => r.Title == "Income statement");
            Assert.Equal(new[] { "Sales", "Revenue", "Costs", "Profit" }, report.ReportLines.Select(l => l.Name));
            Assert.Same(item(project, "Revenue"), report.ReportLines[1].AssociatedSchematicNode);
            Assert.Equal("ReportTotal", report.ReportLines[3].ReportFormatName);
        }

        [Fact]
        public void BuildModelWritesFormulasTidiesSetsInputsAndTimeGroupsSectionsAndSaves()
        {
            // a component library with one component, embedded through the stand-in
            string library = Path.Combine(Path.GetTempPath(), "amy-lib-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(library);
            IProject component = newProject();
            component.Description = "Revenue from volume and price";
            IEquationNode sales = component.AddNewVariable();
            sales.Name = "Sales";
            sales.EquationLocal = "[Units sold] * [Unit price]";
            component.FilePath = Path.Combine(library, "Revenue.obc");
            Assert.True(component.Save());
            IProject project = newProject();
            ComponentEmbeddingManager.Initialize("test-key", new DirectoryInfo(library), ".obc", project.LoadComponentInternal);
            while (!ComponentEmbeddingManager.ComponentsScanned) Thread.Sleep(20);
            Thread.Sleep(200);

            // the model to build: a report whose line has no formula yet, an item nothing uses, and two items that refer
            // to each other (a circular reference, severe: the validation reports it and the calculation, which needs WPF, is skipped)
            IReport report = project.NodeFactory.Report(project);
            project.Reports.Add(report);
            report.Title = "Income statement";
            IEquationNode revenue = project.AddNewVariable();
            revenue.Name = "Revenue";
            report.AddLine(project.NodeFactory.ReportLine(revenue, report));
            IEquationNode old = project.AddNewVariable();
            old.Name = "Old item";
            old.EquationLocal = "[Revenue] * 2";
            IEquationNode costs = project.AddNewVariable(), overheads = project.AddNewVariable();
            costs.Name = "Costs";
            overheads.Name = "Overheads";
            costs.EquationLocal = "[Overheads] * 2";
            overheads.EquationLocal = "[Costs] / 10";
            report.AddLine(project.NodeFactory.ReportLine(costs, report));
            project.FilePath = Path.Combine(library, "Built.obz"); // as the build button asks where to save
            DiagramValidator.ValidateStandardTimeItems(project, null, true, false); // its standard time items
            project.UpdateNodeColours(); // as opening a model does: Old item and Period number show as unused

            // MainScreen holds a WPF host (no WPF under Mono): the screen is taken without its controls, with the project
            var screen = (MainScreen)FormatterServices.GetUninitializedObject(typeof(MainScreen));
            GC.SuppressFinalize(screen);
            screen.Project = project;
            var handler = new UINext.Compatibility.ProjectReportHandler();
            handler.SetProject(project, false);
            typeof(MainScreen).GetProperty("_schematicReportHandler", BindingFlags.Instance | BindingFlags.NonPublic).SetValue(screen, handler);

            AIWrapperFactory.SetAPIKey(LLMToUse.Claude, "test-key");
            server.AddReplies(string.Join("\n%%\n",
                "Revenue is volume times price.",                           // summary for the report line
                "<f>[Revenue] = [Volume] * [Price] {$}</f>",                // its formula, then the items it names
                "<f>[Volume] = 100 {unit}</f>",
                "The price is an input.",
                "The model works out revenue from volume and price.",       // general review: summary, review
                "Looks right.",
                "No issues.",                                               // specific review
                "**Items to go on a report**\n[Period number]",            // unused items: one reported, the rest deleted
                "[Price] = 12 {$/unit} constant",                           // sensible values
                "[Start date] = 2025-01-01\n[Model duration] = 24\n[Time step] = Month",
                "[Volume]>**Inputs.Sales**\n[Price]>**Inputs.Sales**",      // sections: inputs, then calculations
                "[Revenue]>**Sales.Revenue**"));
            int before = server.Requests.Count;
            MainScreen.Instance = screen;
            try
            {
                using (var transcript = new AITranscript(ui.Value, () => project, screen, NativeParser.IsValidOBXFormula, project.LoadComponentInternal))
                {
                    typeof(AITranscript).GetMethod("buildModel", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(transcript, new object[] { project });
                }
            }
            finally { MainScreen.Instance = null; }

            // the formula request carried the loaded component's formulas as an example
            Assert.Contains(server.Requests.Skip(before), r => r.Contains("Here is example number 1") && r.Contains("[Units sold] * [Unit price]"));
            // the validation reported the circular reference (so no calculation); the saved model reloads as the program opens it
            var problems = (IList<IProblem>)typeof(MainScreen).GetField("_mostRecentValidation", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(screen);
            Assert.Contains(problems, p => p.Severity == Severity.CriticalError && p.Message.Contains("circular reference"));
            IProject saved = Project.Load(project.FilePath, true, false);
            // formulas for the line and the items it names, the sensible value made an input
            Assert.Equal(new[] { "[Volume] * [Price]", "100", "12", "[Overheads] * 2" }, new[] { "Revenue", "Volume", "Price", "Costs" }.Select(n => item(saved, n).EquationLocal));
            Assert.True(item(saved, "Price").IsInput);
            // of the unused items one deleted, one reported; the time settings of the reply
            Assert.DoesNotContain(saved.EquationNodes(), n => n.Name == "Old item");
            Assert.Contains(saved.Reports, r => r.ReportLines.Any(l => l.AssociatedSchematicNode == item(saved, "Period number")));
            Assert.Equal(24, saved.TimeNode(TimeAxis.Primary).NumberOfPeriods);
            Assert.Equal(new DateTime(2025, 1, 1), saved.TimeNode(TimeAxis.Primary).StartDate);
            // the sections of the structure replies: inputs, then a new sheet with a section for the calculation
            Assert.Equal(new[] { "Inputs.Sales", "Inputs.Sales", "Sales.Revenue" }, new[] { "Volume", "Price", "Revenue" }.Select(n => item(saved, n).Group.FullyQualifiedName));
        }

        [Fact]
        public void WithoutALibraryFolderAmyHasNoExamples()
        {
            // as the program opens Amy where the options' library folder is missing
            ComponentEmbeddingManager.Initialize("test-key", new DirectoryInfo(Path.Combine(Path.GetTempPath(), "amy-none-" + Guid.NewGuid().ToString("N"))), ".obc", path => null);
            while (!ComponentEmbeddingManager.ComponentsScanned) Thread.Sleep(20);
            Thread.Sleep(200);
            AIWrapperFactory.SetAPIKey(LLMToUse.Claude, "test-key");
            Assert.Equal("Sorry I don't have any examples. Please use your best judgement.", AIWrapperFactory.AI(AmyType.FromTranscript, null).FewShotComponents("Revenue", 0d, 3));
        }
    }
}
