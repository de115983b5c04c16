/*
 * A dialog lists the nodes of a circular reference and records how the user wants to resolve it.
 * The caller reads the result from DialogResult and the flags. True means break at the selected
 * node, given by BreakHere. False means cancel. Null comes with either UserChoseToIgnore or
 * UDFInserted. The UDF path rotates the cycle so the selected node comes first, then has the
 * generator rewrite that node's formula.
 */
using FenbeRo;
using System;

#region

using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using UINext.ViewModels;

#endregion

namespace UINext.Views;

/// <summary>
///     Interaction logic for CircularRefHandler.xaml
/// </summary>
public partial class CircularRefHandler : Window
  {
    /// <summary>
    /// Kept in the same order as the list items, so the list's SelectedIndex indexes straight into
    /// it.
    /// </summary>
    private List<IEquationNode> _cycle;
    public bool UserChoseToIgnore { get; private set; }

    private readonly IUDFGenerator UDFMaker;
    private IEquationNode whereToBreak;

    public CircularRefHandler(List<IEquationNode> cycle, bool allowIgnore, IUDFGenerator UDFMaker)
    {
      InitializeComponent();
      if (cycle == null)
        throw new ArgumentNullException(nameof(cycle));

      ListOfItemsInCircularity.ItemsSource = getEqnNodeVMS(cycle);
      btnIgnore.IsEnabled = allowIgnore;
      // The UDF button starts hidden and is never made visible here.
      btnUDF.Visibility = Visibility.Collapsed;
      _cycle = cycle;
      this.UDFMaker = UDFMaker;
    }

    private ObservableCollection<EquationNodeViewModel> getEqnNodeVMS(List<IEquationNode> cycle)
    {
      var ocevm = new ObservableCollection<EquationNodeViewModel>();

      foreach (var item in cycle)
      {
        // Wraps each node for display only, with no parent view model.
        var evm = new EquationNodeViewModel(item, null);
        ocevm.Add(evm);
      }

      return ocevm;
    }

    /// <summary>
    /// Confirms a break point: nothing selected shows a prompt and leaves the dialog open.
    /// </summary>
    private void Button_Click(object sender, RoutedEventArgs e)
    {
      var selIx = ListOfItemsInCircularity.SelectedIndex;
      if (selIx < 0)
      {
        MessageBox.Show("You must select one of the items in the circular reference.");
        return;
      }

      if (selIx >= ListOfItemsInCircularity.Items.Count)
      {
        Telemetry.SubmitIssue(
          $"Tried to access item {selIx} but there were only {ListOfItemsInCircularity.Items.Count} items");
      }

      whereToBreak = _cycle.ToArray()[ListOfItemsInCircularity.SelectedIndex];
      DialogResult = true;
      Hide();
    }

    private void btnCancel_Click(object sender, RoutedEventArgs e)
    {
      // WPF throws InvalidOperationException when DialogResult is set on a window not opened with
      // ShowDialog. The exception is reported and the window is still hidden.
      try
      {
        DialogResult = false;
      }
      catch (InvalidOperationException ex)
      {
        Telemetry.SubmitException(ex);
      }

      Hide();
    }

    private void btnIgnore_Click(object sender, RoutedEventArgs e)
    {
      DialogResult = null;
      UserChoseToIgnore = true;
      Hide();
    }

    public IEquationNode BreakHere => whereToBreak;

    private void btnUDF_Click(object sender, RoutedEventArgs e)
    {
      var sortedCycle = sortCycle(_cycle, ListOfItemsInCircularity.SelectedIndex);
      var UDFCode = UDFMaker.CodeEquivalent(sortedCycle);
      // With no dependents, the generator decides: either the first node's formula is cleared and
      // the dialog closes as UDF-inserted, or the dialog stays open with nothing changed.
      if (UDFMaker.LoopHasNoDependents)
      {
        if (UDFMaker.UserWantsToBreakLoopWithNoDependents)
        {
          sortedCycle[0].EquationOBXInternal = "";
          DialogResult = null;
          UDFInserted = true;
          Hide();
        }

        // Parameter left alone, we don't need to insert a UDF
        return;
      }

      if (string.IsNullOrEmpty(UDFCode))
      {
        MessageBox.Show("There was an unexpected problem creating the UDF.");
        return;
      }

      // After rotation the selected node is first, so it receives the UDF code and the formula
      // that calls it.
      var target = sortedCycle[0];
      target.UDFCode = UDFCode;
      target.EquationOBXInternal = UDFMaker.OBXFormulaUsingUDF();
      if (UDFMaker.TargetWasConstant)
        target.IsConstant = true;

      DialogResult = null;
      UDFInserted = true;
      Hide();
    }

    // Sorts the equation nodes in the cyle so the ones before the selected node go on the end of the list
    private IList<IEquationNode> sortCycle(List<IEquationNode> cycle, int selectedIndex)
    {
      var fixedCycle = new List<IEquationNode>();
      for (var i = selectedIndex; i < cycle.Count; i++)
      {
        fixedCycle.Add(cycle[i]);
      }

      for (var i = 0; i < selectedIndex; i++)
      {
        fixedCycle.Add(cycle[i]);
      }

      return fixedCycle;
    }

    public bool UDFInserted { get; private set; }
  }
