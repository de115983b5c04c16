/*
 * Saves and reloads the small model in both file formats, with and without a password. It checks
 * that corrupt text, bad JSON and JSON naming a type outside the program give no model, and that a
 * report file naming such a type throws. It also loads the model files shipped beside the test
 * output, and checks that closing a project in the main screen leaves its recovery-backup timer
 * unset. The constructor turns off alert boxes before each test.
 */
using System;
using System.IO;
using System.Linq;
using FenbeRo;
using ModelMaker;
using ModelMaker.Models;
using Xunit;

namespace ModelMaker.Tests
{
	public class LoadSaveTests
	{
		/// <summary>
		/// xUnit makes a new instance for every test, so alerts are off before each one runs.
		/// </summary>
		public LoadSaveTests() => UIGlobals.SuppressAlerts = true;

		/// <summary>
		/// A fresh name in the temp folder, so no test overwrites another's file.
		/// </summary>
		private static string TempFile(string extension) => Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + extension);

		[Theory]
		[InlineData(".obz")]
		[InlineData(".obx")]
		public async void SavedModelLoadsWithItemsFormulasUnitsReportsAndTime(string extension)
		{
			var path = TempFile(extension);
			// Save returns the path it wrote, which must be the one asked for.
			Assert.Equal(path, OBZLoadSave.Save(SmallModel.Build(), path, null));

			Project loaded = await OBZLoadSave.LoadAsync(path, true);

			Assert.Equal("[Price] * [Volume]", SmallModel.Item(loaded, "Revenue").EquationLocal);
			Assert.Equal("$", SmallModel.Item(loaded, "Cash").Units.ToString());
			Assert.True(SmallModel.Item(loaded, "Cash") is IStockNode);
			Assert.Contains(loaded.Reports, r => r.Title == "Revenue report" && r.ReportLines.Count == 1);
			// The model's primary time axis must come back with four yearly periods.
			Assert.Equal(4, loaded.TimeNode(TimeAxis.Primary).NumberOfPeriods);
			Assert.Equal(timeStep.Year, loaded.TimeNode(TimeAxis.Primary).TimeStep);
		}

		[Fact]
		public async void PasswordProtectedModelOpensOnlyWithItsPassword()
		{
			var path = TempFile(".obz");
			OBZLoadSave.Save(SmallModel.Build(), path, "s3cret");

			// The load asks for the password through this delegate, so it is set before each load.
			RijndaelExample.AskForPassword = () => "s3cret";
			Assert.NotNull(SmallModel.Item(await OBZLoadSave.LoadAsync(path, true), "Revenue"));

			RijndaelExample.AskForPassword = () => "wrong";
			// With the wrong password LoadAsync throws, while LoadFromJson returns null instead.
			await Assert.ThrowsAnyAsync<Exception>(() => OBZLoadSave.LoadAsync(path, true));
			Assert.Null(OBZLoadSave.LoadFromJson(path, true, false));
		}

		[Fact]
		public void CorruptFileGivesNoModel()
		{
			var path = TempFile(".obz");
			File.WriteAllText(path, "this is not a model");
			RijndaelExample.AskForPassword = () => "";

			// All three entry points return null rather than throwing for text that is not a
			// model.
			Assert.Null(OBZLoadSave.FromCompressedJsonString("this is not a model", true));
			Assert.Null(OBZLoadSave.FromJsonString("{ not json", true));
			Assert.Null(OBZLoadSave.LoadFromJson(path, true, false));
		}

		[Fact]
		public void AModelFileNamingATypeNotTheProgramsIsNotRead()
		{
			var project = SmallModel.Build();
			// The input value puts a known number into the JSON so it can be found and replaced
			// below.
			SmallModel.Item(project, "Price").AddMultipleInputValues(null, new object[] { 12345.5 });
			string json = OBZLoadSave.ToJson(project);

			Assert.Equal(12345.5, ((VariableNode)SmallModel.Item(OBZLoadSave.FromJsonString(json, true), "Price")).MultipleInputValues.Single().Values.Single());
			// Putting an object that names a framework type in place of the number makes the model
			// load return null.
			Assert.Null(OBZLoadSave.FromJsonString(json.Replace(" 12345.5", " { \"$type\": \"System.Version, mscorlib\" }"), true));
		}

		[Fact]
		public void AReportFileNamingATypeNotTheProgramsIsNotRead()
		{
			var project = SmallModel.Build();
			SmallModel.Item(project, "Revenue").AddMultipleInputValues(null, new object[] { 12345.5 });
			// The report as the program writes it with its lines' items (an exported report leaves them out).
			string json = Newtonsoft.Json.JsonConvert.SerializeObject(project.Reports.Single(), ModelMaker.Commands.ReportExporter.Settings);
			var path = TempFile(ModelMaker.Commands.ReportExporter.Extension);
			File.WriteAllText(path, json);
			Assert.Equal(12345.5, ((VariableNode)Report.FromJson(path).ReportLines.Single().AssociatedSchematicNode).MultipleInputValues.Single().Values.Single());

			File.WriteAllText(path, json.Replace("[12345.5]", "[{ \"$type\": \"System.Version, mscorlib\" }]"));
			// Unlike the model load, Report.FromJson throws JsonSerializationException for a
			// foreign type.
			Assert.Throws<Newtonsoft.Json.JsonSerializationException>(() => Report.FromJson(path));
		}

		[Fact]
		public void ShippedModelFilesLoad()
		{
			var dir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Models");
			var fromJson = OBZLoadSave.FromJsonString(File.ReadAllText(Path.Combine(dir, "revenue.obx")), true);
			var fromObz = OBZLoadSave.FromCompressedJsonString(File.ReadAllText(Path.Combine(dir, "revenue.obz")), true);

			Assert.Equal("[Price] * [Volume]", SmallModel.Item(fromJson, "Revenue").EquationLocal);
			Assert.Equal(SmallModel.Item(fromJson, "Volume").EquationLocal, SmallModel.Item(fromObz, "Volume").EquationLocal);
			// Both formats must give the same items, in the same order, with the same formulas.
			Assert.Equal(fromJson.EquationNodes().Select(n => n.Name + "=" + n.EquationLocal), fromObz.EquationNodes().Select(n => n.Name + "=" + n.EquationLocal));
		}

		[Fact]
		public void AProjectClosedInTheMainScreenNoLongerStartsItsRecoveryBackup()
		{
			bool enabled = ModelMakerOptions.RecoveryBackupEnabled;
			int interval = ModelMakerOptions.RecoveryBackupInterval;
			// The private field is read by reflection to see whether a backup timer exists.
			var timer = typeof(Project).GetField("_recoveryBackup", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);
			var path = TempFile(".obz");
			OBZLoadSave.Save(SmallModel.Build(), path, null);
			ModelMakerOptions.RecoveryBackupInterval = 5;
			// Backups are off while the project loads, so loading alone starts no timer.
			ModelMakerOptions.RecoveryBackupEnabled = false;
			var opened = (Project)OBZLoadSave.LoadFromJson(path, true, true);
			try
			{
				var screen = SmallModel.Screen(opened, null);
				// Clearing the screen's project closes it; turning backups on afterwards must not
				// give the closed project a timer.
				screen.Project = null;

				ModelMakerOptions.RecoveryBackupEnabled = true;
				Assert.Null(timer.GetValue(opened));
			}
			finally
			{
				// Stops any backup that did start and restores both stored options.
				opened.closeRecoveryBackupifExists();
				ModelMakerOptions.RecoveryBackupEnabled = enabled;
				ModelMakerOptions.RecoveryBackupInterval = interval;
			}
		}
	}
}
