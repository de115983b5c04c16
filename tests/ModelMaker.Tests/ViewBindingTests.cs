using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Xunit;

namespace ModelMaker.Tests
{
	/// <summary>
	/// The main window is WPF (compiled, not run here): its bindings are followed to the view model's source.
	/// </summary>
	public class ViewBindingTests
	{
		[Fact]
		public void EachUserCommandOfTheMainWindowIsBoundToAMemberOfItsViewModel()
		{
			string dir = AppDomain.CurrentDomain.BaseDirectory;
			while (!File.Exists(Path.Combine(dir, "Enterprise.sln"))) { dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar)); }
			string src = Path.Combine(dir, "029_UINext", "src");
			string vm = File.ReadAllText(Path.Combine(src, "ViewModels", "MainWindowViewModel.cs"));
			string views = string.Join("\n", Directory.GetFiles(Path.Combine(src, "Views"), "*.xaml", SearchOption.AllDirectories).Select(File.ReadAllText));
			string window = File.ReadAllText(Path.Combine(src, "Views", "MainWindow.xaml"));

			// The flag, index and discount commands are reached through the Flags, Indices and Discounts menus, auto
			// units through its click (the model's time unit), the end of an edit by the view model itself.
			var reachedOtherwise = new[] { "NewFlagCommand", "NewIndexCommand", "NewDiscountFactorCommand", "SetFlagCommand", "SetIndexCommand",
				"SetDiscountCommand", "AutoUnitsCommand", "EndEditEquationCommand", "AIModelReviewCommand" };
			var commands = Regex.Matches(vm, @"public (?:ICommand|RelayCommand) (\w+)").Cast<Match>().Select(m => m.Groups[1].Value).ToList();
			Assert.True(commands.Count > 100);
			Assert.Empty(commands.Except(reachedOtherwise).Where(c => !Regex.IsMatch(views, @"\{Binding (MainWindowViewModel\.)?" + c + @"\b")));
			foreach (var menu in new[] { "Flags", "Indices", "Discounts" }) { Assert.Contains("{Binding " + menu + ".CompositeChildren}", window); }
			Assert.Contains("cmdAutoUnits()", File.ReadAllText(Path.Combine(src, "Views", "MainWindow.xaml.cs")));

			// Outside its menus' item templates, each path of the window starts with a member of the view model.
			string outsideTemplates = Regex.Replace(window, "<DataTemplate>.*?</DataTemplate>", "", RegexOptions.Singleline);
			var paths = Regex.Matches(outsideTemplates, @"\{Binding (\w+)").Cast<Match>().Select(m => m.Groups[1].Value).Distinct().ToList();
			Assert.Empty(paths.Where(p => !Regex.IsMatch(vm, @"public [\w.<>?]+ " + p + @"\b")));
		}
	}
}
