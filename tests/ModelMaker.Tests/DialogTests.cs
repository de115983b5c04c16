/*
 * Opens the program's WinForms dialogs through the same calls the ribbon uses, drives their
 * controls from a timer while each dialog runs modally, and then checks the resulting model
 * changes. The drive helper polls for a visible form of the wanted type and runs the test's
 * actions on it. The screen helper builds a MainScreen without running its constructor and wires
 * it only to a project and a report handler. Each test gets its own sample project, because xUnit
 * creates the class once per test.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Windows.Forms;
using FenbeRo;
using UINext.Compatibility;
using Xunit;

namespace ModelMaker.Tests
{
	/// <summary>
	/// The WinForms dialogs the ribbon commands open, shown (under Xvfb) and driven as a user would.
	/// MainScreen holds a WPF host and cannot be built under Mono, so its dialog-opening actions run
	/// on a MainScreen object that holds only the project and its report handler.
	/// </summary>
	public class DialogTests
	{
		private readonly IProject project = SmallModel.Build();

		private MainScreen screen(IProject project = null)
		{
			project = project ?? this.project;
			// GetUninitializedObject skips the constructor, and suppressing the finalizer keeps
			// the partly built screen from being finalized later.
			var screen = (MainScreen)FormatterServices.GetUninitializedObject(typeof(MainScreen));
			GC.SuppressFinalize(screen);
			screen.Project = project;
			var handler = new ProjectReportHandler();
			handler.PostInitialize(screen, project, new MergeHelper(), new FactorFactory(ModelMakerOptions.LibraryLocation),
				new DiagramValidator(), new ImportedModuleList(), false);
			// The report handler is set through a non-public property by reflection, because the
			// screen's own setup never ran.
			typeof(MainScreen).GetProperty("_schematicReportHandler", BindingFlags.Instance | BindingFlags.NonPublic).SetValue(screen, handler);
			// The screen shows a selection in its WPF panes, which Mono cannot load.
			typeof(ProjectReportHandler).GetField("SchematicSelectionChanged", BindingFlags.Instance | BindingFlags.NonPublic).SetValue(handler, null);
			return screen;
		}

		/// <summary>Runs the action, driving the first form of type T it shows (its modal dialog) as a user would.</summary>
		private static void drive<T>(Action<T> user, Action open) where T : Form
		{
			Exception fault = null;
			var started = DateTime.Now;
			// A WinForms timer ticks on the UI thread, so it keeps firing inside the modal loop
			// that open() starts.
			var timer = new Timer { Interval = 50 };
			timer.Tick += (s, e) =>
			{
				var form = Application.OpenForms.OfType<T>().FirstOrDefault(f => f.Visible);
				// Until the form appears, each tick returns and waits; after 20 seconds the timer
				// stops and a timeout is reported.
				if (form == null && (DateTime.Now - started).TotalSeconds < 20) { return; }
				timer.Stop();
				try { if (form == null) { throw new TimeoutException(typeof(T).Name + " was not shown"); } user(form); }
				catch (Exception ex) { fault = ex; form?.Close(); }
			};
			timer.Start();
			// The timer is disposed even if open() throws.
			try { open(); } finally { timer.Dispose(); }
			if (fault != null) { throw fault; }
		}

		private static T control<T>(Form form, string name) where T : Control =>
			form.Controls.Find(name, true).OfType<T>().First();

		private static void click(Form form, string name) => control<Button>(form, name).PerformClick();

		[Fact]
		public void UnitManager_RenamesAUnitThroughoutTheModel()
		{
			drive<UnitManager>(form =>
			{
				var grid = control<DataGridView>(form, "UnitsDataGridView");
				grid.Rows.Cast<DataGridViewRow>().Single(r => (string)r.Cells[0].Value == "$").Cells[0].Value = "USD";
				click(form, "btnUseForModel");
			}, () => screen().showUnitManager());

			// Renaming $ to USD changes the plain unit but leaves Price's compound unit $/unit
			// unchanged.
			Assert.Equal("USD", SmallModel.Item(project, "Opening Cash").Units.ExternalRepresentation);
			Assert.Equal("$/unit", SmallModel.Item(project, "Price").Units.ExternalRepresentation);
		}

		[Fact]
		public void UnitManager_WithOnlyBuiltInUnits_FirstAsksForADefaultThenCloses()
		{
			var empty = new Models.Project(NodeFactory.Instance);
			// The outer drive waits for the unit manager, while the inner one closes the first
			// form shown, which is the prompt for a default unit.
			drive<UnitManager>(form => form.AcceptButton.PerformClick(),
				() => drive<Form>(inputBox => inputBox.Close(), () => screen(empty).showUnitManager()));
		}

		[Fact]
		public void NewSubscriptAndManageArrays_AddEditAndApplyAnArray()
		{
			var main = screen();
			var price = SmallModel.Item(project, "Price");
			drive<newSubscript>(form =>
			{
				control<TextBox>(form, "txtName").Text = "Region";
				control<TextBox>(form, "txtElements").Text = "North, South";
				click(form, "btnOK");
			}, () => main.AddOrEditSubscript(null, price));
			var region = project.Dimensions["Region"];
			Assert.Equal(2, region.Elements.Count);
			Assert.Contains(region, price.Dimensions);
			UndoManager.Instance.Undo(); // one step takes the new array off the item and out of the model
			Assert.False(project.Dimensions.Contains("Region") || price.Dimensions.Contains(region));
			UndoManager.Instance.Redo();

			drive<newSubscript>(form =>
			{
				control<TextBox>(form, "txtElements").Text = "North,South,East";
				click(form, "btnOK");
			}, () => main.AddOrEditSubscript("Region", price));
			// Editing keeps the same Region object and changes its elements in place, in the order
			// typed.
			Assert.Equal(new[] { "North", "South", "East" }, region.Elements.Select(x => x.Name));

			var opening = SmallModel.Item(project, "Opening Cash");
			drive<ManageDimensionsForSelection>(form =>
			{
				var list = control<CheckedListBox>(form, "checkedListBox");
				list.SetItemChecked(list.Items.IndexOf("Region"), true);
				click(form, "btnSave");
			}, () => main.ArraysManage(new INode[] { opening }));
			Assert.Contains(region, opening.Dimensions);
		}

		[Fact]
		public void MergeFormChoice_GivesTheItemToMergeInto()
		{
			var targets = new[] { SmallModel.Variable(project, "Unit price", "", "$/unit"), SmallModel.Item(project, "Price") };
			// Invoke passes this array as the method's arguments and writes the ref argument's new
			// value back into it.
			object[] args = { targets, targets[0] };
			drive<MergeFormChoice>(form =>
			{
				control<ComboBox>(form, "ComboBox1").Text = "Price";
				click(form, "cmdOK");
			}, () => typeof(MainScreen).GetMethod("_schematicHandler_MergeAlert", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(screen(), args));
			Assert.Same(targets[1], args[1]);
		}

		[Fact]
		public void Options_OkStoresTheSettingTyped()
		{
			var options = ModelMakerOptions.Instance;
			// The current setting is saved and restored in finally because the options are shared
			// by all tests.
			var spacing = options.SpacingBetweenBlocks;
			try
			{
				drive<Options>(form =>
				{
					control<TextBox>(form, "txtSpacingBlocks").Text = (spacing + 1).ToString();
					click(form, "_btnOK");
				}, () => screen().ShowOptionsDialog());
				Assert.Equal(spacing + 1, ModelMakerOptions.Instance.SpacingBetweenBlocks);
			}
			finally
			{
				options.SpacingBetweenBlocks = spacing;
			}
		}

		[Fact]
		public void FactorDialogs_DescribeTheDiscountAndEscalationChosen()
		{
			// Each factor dialog is created by the test, shown with ShowDialog, and disposed after
			// its result has been read.
			using (var discount = new NewDiscount(project))
			{
				drive<NewDiscount>(form =>
				{
					control<TextBox>(form, "txtName").Text = "WACC";
					control<RadioButton>(form, "rdoMidPeriod").Checked = true;
					click(form, "btnAddFlag");
				}, () => discount.ShowDialog());
				Assert.Equal("WACC", discount.DiscountDesired.Name);
				Assert.Equal(PeriodBasis.BasisMid, discount.DiscountDesired.Basis);
			}
			using (var escalation = new NewEscalation(project))
			{
				drive<NewEscalation>(form =>
				{
					control<TextBox>(form, "txtName").Text = "CPI";
					control<RadioButton>(form, "rdoQuarters").Checked = true;
					click(form, "btnAddFlag");
				}, () => escalation.ShowDialog());
				Assert.Equal(timeStep.Quarter, escalation.EscalationDesired.EscalationFrequency);
			}
		}

		[Fact]
		public void PickerDialogs_FindItemsByName()
		{
			using (var optimise = new frmOptimise(project.EquationNodes().ToList(), null))
			{
				drive<frmOptimise>(form =>
				{
					// Lower-case text finds Price, so the name match ignores case.
					control<TextBox>(form, "txtChooseVar").Text = "price";
					click(form, "btnAdd");
					click(form, "btnOK");
				}, () => optimise.ShowDialog());
				Assert.Equal(DialogResult.OK, optimise.DialogResult);
				Assert.Equal(new[] { "Price" }, optimise.ChosenVars.Select(x => x.Name));
			}
			using (var pick = new GetItemNameAuto())
			{
				drive<GetItemNameAuto>(form =>
				{
					control<TextBox>(form, "ClsCustomAutoCompleteTextbox1").Text = "Revenue";
					click(form, "btnOK");
				}, () => pick.ShowDialog());
				Assert.Equal(DialogResult.OK, pick.DialogResult);
				Assert.Equal("Revenue", pick.ClsCustomAutoCompleteTextbox1.Text);
			}
		}

		[Fact]
		public void WaitForm_ShowsProgressAndPassesOnCancel()
		{
			WaitForm.ShowWaitForm("Starting model creation...", 0, 3, true);
			try
			{
				Assert.True(WaitForm.IsShown);
				WaitForm.SetProgressValueAndMessage(2, "Creating model...");
				// The form is read from a private static field, and its controls are used through
				// Invoke on the thread that owns the form.
				var form = (PleaseWaitForm)typeof(WaitForm).GetField("_form", BindingFlags.Static | BindingFlags.NonPublic).GetValue(null);
				form.Invoke(new Action(() =>
				{
					Assert.Equal("Creating model...", form.LabelMessage.Text);
					control<Button>(form, "btnCancel").PerformClick();
				}));
				Assert.True(WaitForm.CancellationRequested);
			}
			finally
			{
				WaitForm.CloseWaitForm();
			}
			Assert.False(WaitForm.IsShown);
		}
	}
}
