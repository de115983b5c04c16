/*
 * Turns the command names the WPF window uses into ICommand objects. CreateCommand first looks in
 * this assembly for a concrete ICommand class of that name, under ModelMaker.Commands and then
 * ModelMaker, and builds it by reflection. Failing that, it wraps an entry of the static actions
 * table in a MainScreenCommand. Those wrapped actions look up MainScreen.Instance each time they
 * run, so a command made before a model is open works once one is. Most actions take their nodes
 * from the parameter and otherwise fall back to the project's selection or to the selected lines
 * of the active report page.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Input;
using FenbeRo;
using ModelMaker.ViewServiceProvider;

namespace ModelMaker
{
	/// <summary>
	/// How the WPF window reaches the controller: the main window service, the MainScreen, and
	/// the ribbon's commands by name.
	/// </summary>
	public interface IModelMakerBridgeService
	{
		IMainWindowServiceProvider MainWindowServiceProvider { get; }
		object MainScreenInstance { get; }
		ICommand CreateCommand(string commandName, params object[] args);
	}

	/// <summary>
	/// Makes the commands the WPF window asks for by name. A name that is a command class of this
	/// program (ModelMaker.Commands.ChangeToBalanceCommand, ImportComponentCommand, ...) gives a
	/// new one, built with the arguments given; the other names run the MainScreen action of the
	/// same name. A command runs on the current MainScreen; its parameter, where it has one, is
	/// the node, nodes or value it acts on (by default the current selection).
	/// </summary>
	public class ModelMakerBridgeService : IModelMakerBridgeService
	{
		/// <summary>
		/// The active container's provider comes first. Failing that, the MainScreen's WPF window
		/// is used if it implements the interface. With neither, the result is null.
		/// </summary>
		public IMainWindowServiceProvider MainWindowServiceProvider =>
			AppContainer.ActiveContainer?.MainWindowServiceProvider ?? MainScreen.Instance?.WpfWindow as IMainWindowServiceProvider;

		public object MainScreenInstance => MainScreen.Instance;

		/// <summary>
		/// Each call gives a new MergeHelper, so no merge state is shared between callers.
		/// </summary>
		public static IMergeHelper CreateMergeHelperStatic()
		{
			return new MergeHelper();
		}

		public ICommand CreateCommand(string commandName, params object[] args)
		{
			// An empty name also throws ArgumentNullException here, not ArgumentException.
			if (string.IsNullOrEmpty(commandName)) { throw new ArgumentNullException(nameof(commandName)); }
			var type = commandType(commandName);
			if (type != null)
			{
				// The window hands itself to some commands (ImportComponentCommand, ...) that take no
				// arguments: those are built without it.
				var flags = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;
				// Arguments are passed only when some constructor, public or not, has exactly as
				// many parameters as args has elements. Only the count is checked, not the types,
				// so a count match with unsuitable types makes Activator throw. For example, two
				// args and only a parameterless constructor means the command is built with no
				// arguments.
				bool takesArgs = args != null && args.Length > 0 && type.GetConstructors(flags).Any(c => c.GetParameters().Length == args.Length);
				// NonPublic is included so classes whose constructors are internal or private can
				// be built too.
				return (ICommand)Activator.CreateInstance(type, flags, null, takesArgs ? args : new object[0], null);
			}
			// Reached only when no command class has this name, so a class shadows a table entry
			// with the same name.
			if (actions.TryGetValue(commandName, out var action))
			{
				// Null args become an empty array; Execute relies on this when it reads
				// _args.Length.
				return new MainScreenCommand(commandName, action, args ?? new object[0]);
			}
			throw new ArgumentException("There is no command called '" + commandName + "'.", nameof(commandName));
		}

		private static Type commandType(string name)
		{
			var assembly = typeof(ModelMakerBridgeService).Assembly;
			// ModelMaker.Commands is tried before ModelMaker, and abstract or non-ICommand types
			// are passed over. For example, "ImportComponentCommand" resolves to
			// ModelMaker.Commands.ImportComponentCommand when that type exists.
			return new[] { "ModelMaker.Commands.", "ModelMaker." }.Select(ns => assembly.GetType(ns + name))
				.FirstOrDefault(t => t != null && !t.IsAbstract && typeof(ICommand).IsAssignableFrom(t));
		}

		#region The MainScreen's actions

		/// <summary>
		/// The parameter can be one node, a sequence of nodes, or any other collection whose INode
		/// members are kept; each of these is copied with ToList. Anything else, null included,
		/// falls back to the project's current selection. With no model open, the result is an
		/// empty list.
		/// </summary>
		private static IEnumerable<INode> selection(object parameter)
		{
			switch (parameter)
			{
				case INode node: return new[] { node };
				case IEnumerable<INode> nodes: return nodes.ToList();
				// The string check keeps a text parameter from being read as a sequence of
				// characters. Such a text then falls through to the current selection.
				case System.Collections.IEnumerable items when !(parameter is string): return items.OfType<INode>().ToList();
			}
			return MainScreen.Instance?.Project?.Selection?.ToList() ?? new List<INode>();
		}

		private static IEnumerable<IReportLine> selectedReportLines(object parameter)
		{
			// Without a line or lines as the parameter, the selected lines of the active report
			// page are used. With no active page, the result is an empty list.
			if (parameter is IReportLine line) { return new[] { line }; }
			if (parameter is IEnumerable<IReportLine> lines) { return lines.ToList(); }
			var report = MainScreen.Instance?.ActiveReportPage;
			return report?.ReportLines?.Where(x => x != null && x.Selected).ToList() ?? new List<IReportLine>();
		}

		/// <summary>
		/// Keys use the default case-sensitive comparer, so names must match exactly. Each action
		/// receives the current MainScreen, the parameter (or the first argument), and all the
		/// arguments; none of these actions reads the third.
		/// </summary>
		private static readonly Dictionary<string, Action<MainScreen, object, object[]>> actions = new Dictionary<string, Action<MainScreen, object, object[]>>
		{
			{ "AddBalanceCommand", (m, p, a) => m.SchematicReportHandler.AddStock() },
			{ "AddItemCommand", (m, p, a) => m.SchematicReportHandler.AddVariable() },
			{ "AddGroupCommand", (m, p, a) => m.SchematicReportHandler.AddGroup() },
			{ "AddSubGroupCommand", (m, p, a) =>
				{
					// A group passed in becomes the parent; otherwise SelectedTLG(false) supplies
					// it. When both are null, AddGroup is called without a parent.
					var parent = p as IGroupNode ?? m.SchematicReportHandler.SelectedTLG(false);
					if (parent == null) { m.SchematicReportHandler.AddGroup(); } else { m.SchematicReportHandler.AddGroup(parent); }
				} },
			{ "AddActualsOneEquationNode", (m, p, a) =>
				{
					var helper = new ActualsHelper(m.Project);
					// One ActualsHelper serves every selected equation node; nodes of other kinds
					// are skipped.
					foreach (var node in selection(p).OfType<IEquationNode>().ToList()) { helper.AddActualsForOneEquationNode(node); }
				} },
			{ "AddCommentCommand", (m, p, a) => m.AddComment() },
			{ "AddExternalLinkCommand", (m, p, a) =>
				{
					// The editor is shown modeless, bound to a new view model for the current
					// project.
					var window = ApplicationServiceProvider.Instance.GetService<UINext.IWindowService>().CreateWindow(UINext.WindowKinds.ExternalLinksEditorWindow);
					((UINext.IView)window).DataContext = new UINext.ViewModels.ExternalLinksEditorViewModel(m.Project);
					window.Show();
				} },
			{ "ApplyDateUnitsCommand", (m, p, a) => MainScreen.cmdApplyDateUnits(selection(p)) },
			{ "ApplyFactorUnitsCommand", (m, p, a) => MainScreen.cmdApplyFactorUnits(selection(p)) },
			{ "ApplyPercentUnitsCommand", (m, p, a) => MainScreen.cmdApplyPercentUnits(selection(p)) },
			{ "ApplyStandardNumberFormatCommand", (m, p, a) => MainScreen.cmdApplyStandardNumberFormat(selection(p)) },
			{ "BrowseForComponentCommand", (m, p, a) => new Commands.ImportComponentCommand().Execute(ModuleMaker.GetModuleToLoad()) },
			{ "DataTableImportCommand", (m, p, a) => m.cmdDataTableImport() },
			{ "DocumentInExcelCommand", (m, p, a) => documentIn(m, "excel.exe") },
			{ "DocumentInPowerPointCommand", (m, p, a) => documentIn(m, "powerpnt.exe") },
			{ "DocumentInWordCommand", (m, p, a) => documentIn(m, "winword.exe") },
			{ "EmailSupportCommand", (m, p, a) => Process.Start("mailto:support@product-site.example") },
			{ "ExitAppCommand", (m, p, a) => m.Close(true) },
			{ "OpenCourseCommand", (m, p, a) => Process.Start(GlobalConstants.CalmetoHomePage) },
			{ "OpenDocumentationCommand", (m, p, a) => Process.Start("https://docs.example/documentation/") },
			{ "ShowQuickStartPageCommand", (m, p, a) => Process.Start("https://docs.example/documentation/") },
			{ "SelectScenariosCommand", (m, p, a) =>
				{
					// A list of names passed in picks the scenarios; otherwise every scenario in
					// the model is calculated. If the result handler is not a
					// MainScreenCalcBlockHandler, ScenariosWithResults becomes null.
					var names = (p as IEnumerable<string>)?.ToList() ?? m.Project.ScenariosInModel;
					m.Project.ScenariosWithResults = (m.Project.ResultHandler as MainScreenCalcBlockHandler)?.CalculateScenarios(names);
				} },
			{ "SelectComparisonScenarioCommand", (m, p, a) =>
				{
					// The comparison scenario's results join those of the selected scenarios.
					var name = p as string ?? m.Project.ScenariosInModel.FirstOrDefault();
					var results = (m.Project.ResultHandler as MainScreenCalcBlockHandler)?.CalculateScenarios(new List<string> { name });
					if (results == null) { return; }
					// With no earlier results, the comparison results become the whole set.
					if (m.Project.ScenariosWithResults == null) { m.Project.ScenariosWithResults = results; return; }
					// A scenario already present is overwritten under its key rather than added
					// twice.
					foreach (var pair in results) { m.Project.ScenariosWithResults[pair.Key] = pair.Value; }
				} },
			{ "SetMeaningCommand", (m, p, a) =>
				{
					var meaning = p as INodeMeaning;
					// With no meaning passed, the user picks one in ChooseDescription, and
					// cancelling ends the command without changes.
					if (meaning == null)
					{
						var choose = new UINext.Views.ChooseDescription(NodeMeaning.Root, name => NodeMeaning.Root.AddSubMeaning(name));
						if (choose.ShowDialog() != true) { return; }
						meaning = choose.SelectedMeaning;
					}
					// A meaning parameter is not a selection, so null is passed then and selection
					// falls back to the current selection. Only equation nodes get the meaning.
					foreach (var node in selection(p is INodeMeaning ? null : p).OfType<IEquationNode>()) { node.StandardDescription = meaning; }
				} },
			{ "TogglePreviewCommand", (m, p, a) =>
				{
					if (m.SpreadsheetPreviewManager.IsVisible) { m.SpreadsheetPreviewManager.Hide(); } else { m.SpreadsheetPreviewManager.Show(); }
				} },
			{ "UnpinChartsCommand", (m, p, a) =>
				{
					// A chart stays pinned (is shown again after each recalculation) until this.
					var finder = ((m.WpfWindow as IMainWindowServiceProvider)?.DataContext as UINext.ViewModels.MainWindowViewModel)?.ChildViewModel as UINext.ViewModels.IViewModelFinder;
					// A node is skipped when the window's child view model cannot find view models
					// or has none for that node.
					foreach (var node in m.Project.EquationNodes())
					{
						(finder?.TryFindViewModel(node) as UINext.ViewModels.EquationNodeViewModel)?.UnpinChart();
					}
				} },
			{ "AddOrEditSubscriptCommand", (m, p, a) => m.AddOrEditSubscript(null, p as IEquationNode) },
			{ "ArraysManageSelectionCommand", (m, p, a) => m.ArraysManage(selection(p)) },
			{ "BreakByArrayCommand", (m, p, a) => m.BreakByArray(selection(p)) },
			{ "ChangeToFlagCommand", (m, p, a) => m.CmdChangeToFlag(selection(p).ToList()) },
			{ "ChangeToFlowCommand", (m, p, a) => m.CmdChangeToFlow(selection(p)) },
			{ "ChangeToReportHeaderCommand", (m, p, a) => m.CmdChangeToReportHeaderSubheader(selectedReportLines(p), 1) },
			{ "ChangeToReportSubHeaderCommand", (m, p, a) => m.CmdChangeToReportHeaderSubheader(selectedReportLines(p), 2) },
			{ "ChangeToReportLineCommand", (m, p, a) => m.CmdChangeToReportLine(selectedReportLines(p).OfType<IReportHeader>()) },
			{ "CollapseAllCommand", (m, p, a) => m.collapseAll() },
			{ "ExpandAllCommand", (m, p, a) => m.expandAll() },
			{ "CompareProjectsCommand", (m, p, a) => m.cmdCompareProjects(p as IProject) },
			{ "CopyCommand", (m, p, a) => m.CopySelection() },
			{ "DeleteCommand", (m, p, a) =>
				{
					var nodes = selection(p).ToList();
					// Nothing is deleted, and Delete is not called, when the selection is empty.
					if (nodes.Any()) { m.Project.Delete(nodes); }
				} },
			{ "ExportComponentCommand", (m, p, a) => m.cmdDoExport() },
			{ "GroupSelectedNodesInNewSectionCommand", (m, p, a) => m.cmdGroupSelectedNodesInNewSection() },
			{ "ImportDataCommand", (m, p, a) => m.cmdImportData() },
			{ "ImportExcelIntoModelCommand", (m, p, a) => m.cmdImportExcelIntoModel() },
			{ "ImportModelCommand", (m, p, a) => m.cmdDoImport(p as string) },
			{ "MakeLambdas", (m, p, a) => m.MakeLambdas(false) },
			{ "MakeLambdaLetCommand", (m, p, a) => m.MakeLambdas(true) },
			{ "ManageUnitsCommand", (m, p, a) => m.showUnitManager() },
			{ "MergeNodesCommand", (m, p, a) => m.SchematicReportHandler.MergeNodes(selection(p).OfType<IEquationNode>().ToList()) },
			{ "NewFlagCommand", (m, p, a) => m.addFlag() },
			{ "NewIndexCommand", (m, p, a) => m.addIndex() },
			{ "NewDiscountFactorCommand", (m, p, a) => m.addDiscount() },
			{ "NewProjectCommand", (m, p, a) => m.newPressed() },
			{ "OpenProjectCommand", (m, p, a) => m.loadPressed() },
			{ "SaveProjectCommand", (m, p, a) => m.Save(false) },
			{ "SaveUnitsCommand", (m, p, a) => new Commands.EditUnitsCommand().Execute(p) },
			{ "OpenAboutDialogCommand", (m, p, a) => m.OpenAboutDialog() },
			{ "OpenOptionsCommand", (m, p, a) => m.ShowOptionsDialog() },
			{ "OpenTimeSettingsCommand", (m, p, a) => m.cmdShowTimeSettingsForm() },
			{ "PlaceholdersToInputsCommand", (m, p, a) => m.PlaceholdersToInputs(p is bool same && same) },
			{ "ProtectBookCommand", (m, p, a) => m.ProtectBook() },
			{ "ResetDialogsCommand", (m, p, a) => UserChoices.ResetAll() },
			{ "ResetIgnoreListCommand", (m, p, a) => m.ResetIgnoreList() },
			{ "SelectAllNodesCommand", (m, p, a) => m.SelectAll() },
			{ "SendToExcelCommand", (m, p, a) => m.cmdSendToExcel(true, true, false) },
			{ "SetAxisCommand", (m, p, a) => m.setAxis(p is TimeAxis axis ? axis : TimeAxis.Primary) },
			{ "SetFlagIndexDiscountCommand", (m, p, a) => m.SetFlagIndexDiscount(p as string) },
			{ "SetProjectPasswordCommand", (m, p, a) => m.PasswordToolStripMenuItem_Click(null, EventArgs.Empty) },
			{ "SplitNodesCommand", (m, p, a) =>
				{
					if (p is IEquationNode node) { m.SchematicReportHandler.SplitNodes(node); } else { m.SchematicReportHandler.SplitNodes(); }
				} },
			{ "TotalCommand", (m, p, a) => m.CmdTotal(selection(p).OfType<IEquationNode>()) },
			{ "ValidateCommand", (m, p, a) => m.Project.ProblemsFound = m.cmdDiagramValidation() },
		};

		/// <summary>
		/// Writes the model's items and formulas as text (as Copy formulas does) beside the model and
		/// opens it in the given Office program.
		/// </summary>
		private static void documentIn(MainScreen m, string program)
		{
			// An unsaved model (empty FilePath) writes to the temp folder. The stem is then empty,
			// so the file is just " documentation.txt".
			string folder = string.IsNullOrEmpty(m.Project.FilePath) ? Path.GetTempPath() : Path.GetDirectoryName(m.Project.FilePath);
			string path = Path.Combine(folder, Path.GetFileNameWithoutExtension(m.Project.FilePath ?? "") + " documentation.txt");
			// An existing file with this name is overwritten. For a model saved as plan.obz, the
			// text goes to "plan documentation.txt" in the same folder.
			File.WriteAllText(path, new global::Commands.CopyFormulasCommand(m.Project).GenerateText());
			// The path is quoted so that a folder containing spaces reaches the program as one
			// argument.
			Process.Start(program, "\"" + path + "\"");
		}

		/// <summary>A MainScreen action as a command.</summary>
		private sealed class MainScreenCommand : ICommand
		{
			private readonly string _name;
			private readonly Action<MainScreen, object, object[]> _action;
			private readonly object[] _args;

			public MainScreenCommand(string name, Action<MainScreen, object, object[]> action, object[] args)
			{
				_name = name;
				_action = action;
				_args = args;
			}

			public event EventHandler CanExecuteChanged
			{
				add { CommandManager.RequerySuggested += value; }
				remove { CommandManager.RequerySuggested -= value; }
			}

			/// <summary>
			/// This only checks that a model is open. RequerySuggested lets WPF ask again whenever
			/// it re-checks its commands.
			/// </summary>
			public bool CanExecute(object parameter) => MainScreen.Instance != null;

			public void Execute(object parameter)
			{
				// The screen is read when the command runs, not when it was made, so it follows
				// whichever model is open.
				var screen = MainScreen.Instance;
				if (screen == null)
				{
					Telemetry.SubmitLog("Command " + _name + " run with no model open");
					return;
				}
				FeatureAndEventReporter.FeatureUsed(_name);
				// An explicit parameter wins over the first construction argument. For example, a
				// command made with args {group} and run with a null parameter acts on that group.
				_action(screen, parameter ?? (_args.Length > 0 ? _args[0] : null), _args);
			}
		}

		#endregion
	}
}
