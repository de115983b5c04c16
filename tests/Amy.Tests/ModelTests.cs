using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using ComponentSuggester;
using FenbeRo;
using ModelMaker;
using ModelMaker.Models;
using Xunit;

namespace Amy.Tests
{
    /// <summary>
    /// Amy's edits of a model made in the test. The dialogs hand these steps to the UI dispatcher
    /// (Dispatcher.Invoke(Action), which Mono's WindowsBase lacks), so the tests run the steps as the
    /// dispatcher would: TextConverter.AddFormulasToOpenbox and AmyFormulaWriter, on this thread.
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

        [Fact]
        public void FormulasInARepliedTextGoIntoTheProject()
        {
            IProject project = newProject();
            IEquationNode price = project.AddNewVariable();
            price.Name = "Price";
            price.EquationLocal = "[Unit cost] * 1.2";
            AIWrapperFactory.SetAPIKey(LLMToUse.Claude, "test-key");
            server.AddReplies("Revenue is volume times price:\n<f>[Revenue] = [Volume] * [Price] {$}</f>\n<f>[Volume] = 100 {unit} constant</f>\n<f>[Price] = 12</f>");
            string reply = AIWrapperFactory.AI(AmyType.EditModel, null).GetResponse("How is revenue worked out?", false).Result;

            // AddFormulasToModel's step: the <f> formulas of the reply, by section, not overwriting formulas
            TextConverter.AddFormulasToOpenbox(project, null, new Dictionary<string, List<string>> { { "Revenue model.Drivers", TextConverter.GetFormulas(reply) } }, NativeParser.IsValidOBXFormula, false);

            Assert.Equal("[Volume] * [Price]", item(project, "Revenue").EquationLocal);
            Assert.Equal("$", item(project, "Revenue").Units.ToString());
            Assert.Equal("100", item(project, "Volume").EquationLocal);
            Assert.True(item(project, "Volume").IsConstant);
            Assert.Equal("Drivers", item(project, "Revenue").Group.Name);
            Assert.Equal("Revenue model", item(project, "Revenue").Group.Group.Name);
            // Price had a formula already and keeps it
            Assert.Equal("[Unit cost] * 1.2", item(project, "Price").EquationLocal);
        }

        [Fact]
        public void FormulasAreWrittenForEachReportLineWithExamplesFromLoadedComponents()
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

            // the model to build: a report whose line has no formula yet
            IReport report = project.NodeFactory.Report(project);
            project.Reports.Add(report);
            report.Title = "Income statement";
            IEquationNode revenue = project.AddNewVariable();
            revenue.Name = "Revenue";
            report.AddLine(project.NodeFactory.ReportLine(revenue, report));

            AIWrapperFactory.SetAPIKey(LLMToUse.Claude, "test-key");
            AmyWrapperBase amy = AIWrapperFactory.AI(AmyType.FromTranscript, project.LoadComponentInternal);
            server.AddReplies("Revenue is volume times price.\n%%\n<f>[Revenue] = [Volume] * [Price] {$}</f>\n%%\n<f>[Volume] = 100 {unit}</f>\n%%\n<f>[Price] = 5 {$/unit}</f>");
            int before = server.Requests.Count;

            // buildModel's first step, with its addFormulasModel as the dispatcher runs it
            AmyFormulaWriter.addFormulasForReportLines(amy, project, _ => { },
                (text, overwrite) => TextConverter.AddFormulasToOpenbox(project, null, TextConverter.GetFormulas(text), NativeParser.IsValidOBXFormula, overwrite));
            project.FilePath = Path.Combine(library, "Built.obz");
            Assert.True(project.Save());

            // the formula request carried the loaded component's formulas as an example
            Assert.Contains(server.Requests.Skip(before), r => r.Contains("Here is example number 1") && r.Contains("[Units sold] * [Unit price]"));
            IProject saved = Project.Load(project.FilePath, true, false);
            Assert.Equal("[Volume] * [Price]", item(saved, "Revenue").EquationLocal);
            Assert.Equal("100", item(saved, "Volume").EquationLocal);
            Assert.Equal("5", item(saved, "Price").EquationLocal);
            Assert.Equal("Revenue", saved.Reports.Single(r => r.Title == "Income statement" && !(r is IDashboard)).ReportLines.Single().Name);
        }
    }
}
