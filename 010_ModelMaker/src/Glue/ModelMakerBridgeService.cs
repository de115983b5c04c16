using System;
using System.Collections.Generic;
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
		public IMainWindowServiceProvider MainWindowServiceProvider =>
			AppContainer.ActiveContainer?.MainWindowServiceProvider ?? MainScreen.Instance?.WpfWindow as IMainWindowServiceProvider;

		public object MainScreenInstance => MainScreen.Instance;

		public static IMergeHelper CreateMergeHelperStatic()
		{
			return new MergeHelper();
		}

		public ICommand CreateCommand(string commandName, params object[] args)
		{
			if (string.IsNullOrEmpty(commandName)) { throw new ArgumentNullException(nameof(commandName)); }
			var type = commandType(commandName);
			if (type != null)
			{
				return (ICommand)Activator.CreateInstance(type, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, null, args ?? new object[0], null);
			}
			if (actions.TryGetValue(commandName, out var action))
			{
				return new MainScreenCommand(commandName, action, args ?? new object[0]);
			}
			throw new ArgumentException("There is no command called '" + commandName + "'.", nameof(commandName));
		}

		private static Type commandType(string name)
		{
			return typeof(ModelMakerBridgeService).Assembly.GetTypes()
				.FirstOrDefault(t => t.Name == name && !t.IsAbstract && typeof(ICommand).IsAssignableFrom(t)
					&& (t.Namespace == "ModelMaker.Commands" || t.Namespace == "ModelMaker"));
		}

		#region The MainScreen's actions

		private static IEnumerable<INode> selection(object parameter)
		{
			switch (parameter)
			{
				case INode node: return new[] { node };
				case IEnumerable<INode> nodes: return nodes.ToList();
				case System.Collections.IEnumerable items when !(parameter is string): return items.OfType<INode>().ToList();
			}
			return MainScreen.Instance?.Project?.Selection?.ToList() ?? new List<INode>();
		}

		private static IEnumerable<IReportLine> selectedReportLines(object parameter)
		{
			if (parameter is IReportLine line) { return new[] { line }; }
			if (parameter is IEnumerable<IReportLine> lines) { return lines.ToList(); }
			var report = MainScreen.Instance?.ActiveReportPage;
			return report?.ReportLines?.Where(x => x != null && x.Selected).ToList() ?? new List<IReportLine>();
		}

		private static readonly Dictionary<string, Action<MainScreen, object, object[]>> actions = new Dictionary<string, Action<MainScreen, object, object[]>>
		{
			{ "AddBalanceCommand", (m, p, a) => m.SchematicReportHandler.AddStock() },
			{ "AddItemCommand", (m, p, a) => m.SchematicReportHandler.AddVariable() },
			{ "AddGroupCommand", (m, p, a) => m.SchematicReportHandler.AddGroup() },
			{ "AddSubGroupCommand", (m, p, a) =>
				{
					var parent = p as IGroupNode ?? m.SchematicReportHandler.SelectedTLG(false);
					if (parent == null) { m.SchematicReportHandler.AddGroup(); } else { m.SchematicReportHandler.AddGroup(parent); }
				} },
			{ "AddCommentCommand", (m, p, a) => m.AddComment() },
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
			{ "ValidateCommand", (m, p, a) => m.cmdDiagramValidation() },
		};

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

			public bool CanExecute(object parameter) => MainScreen.Instance != null;

			public void Execute(object parameter)
			{
				var screen = MainScreen.Instance;
				if (screen == null)
				{
					Telemetry.SubmitLog("Command " + _name + " run with no model open");
					return;
				}
				FeatureAndEventReporter.FeatureUsed(_name);
				_action(screen, parameter ?? (_args.Length > 0 ? _args[0] : null), _args);
			}
		}

		#endregion
	}
}
