/*
 * Defines eight fixed pairings of a time step with a period-end basis, and wraps each one in a
 * view model whose IsEnabled flag follows the current time node. The static constructor builds a
 * single shared collection of these wrappers in a fixed order. Because the constructor is private,
 * that collection is the only source of instances. UpdateTime re-evaluates IsEnabled on every
 * shared wrapper, and IndexOf finds a pair's position in a collection by Equals.
 */
using GalaSoft.MvvmLight;
using FenbeRo;
using System.Collections.ObjectModel;

namespace UINext.ViewModels;

/// <summary>
/// Only the Year step appears with more than one basis; every other step is paired with
/// ModelYearEnd.
/// </summary>
public static class TimeStepPeriodEndBasisPairs
{
	public static readonly TimeStepPeriodEndBasisPair Day = new(timeStep.Day, PeriodEndBasis.ModelYearEnd);
	public static readonly TimeStepPeriodEndBasisPair Week = new(timeStep.Week, PeriodEndBasis.ModelYearEnd);
	public static readonly TimeStepPeriodEndBasisPair Month = new(timeStep.Month, PeriodEndBasis.ModelYearEnd);
	public static readonly TimeStepPeriodEndBasisPair Quarter = new(timeStep.Quarter, PeriodEndBasis.ModelYearEnd);
	public static readonly TimeStepPeriodEndBasisPair SemiAnnual = new(timeStep.SemiAnnual, PeriodEndBasis.ModelYearEnd);
	public static readonly TimeStepPeriodEndBasisPair YearModel = new(timeStep.Year, PeriodEndBasis.ModelYearEnd);
	public static readonly TimeStepPeriodEndBasisPair YearCalendar = new(timeStep.Year, PeriodEndBasis.CalendarYearEnd);
	public static readonly TimeStepPeriodEndBasisPair YearFinancial = new(timeStep.Year, PeriodEndBasis.FinancialYearEnd);
}

public class TimeStepPeriodEndBasisPairViewModel : ViewModelBase
{
    /// <summary>
    /// Filled once by the static constructor; the private setter keeps other code from replacing
    /// it.
    /// </summary>
    internal static ObservableCollection<TimeStepPeriodEndBasisPairViewModel> SharedTimeStepPeriodEndBasisPairs { get; private set; }

    public TimeStepPeriodEndBasisPair Model { get; private set; }

    private bool isEnabled;
    public bool IsEnabled {
        get => isEnabled;
        set => Set(ref isEnabled, value);
    }

    static TimeStepPeriodEndBasisPairViewModel()
    {
        SharedTimeStepPeriodEndBasisPairs = [
			new(TimeStepPeriodEndBasisPairs.Day),
            new(TimeStepPeriodEndBasisPairs.Week),
            new(TimeStepPeriodEndBasisPairs.Month),
            new(TimeStepPeriodEndBasisPairs.Quarter),
            new(TimeStepPeriodEndBasisPairs.SemiAnnual),
            new(TimeStepPeriodEndBasisPairs.YearModel),
            new(TimeStepPeriodEndBasisPairs.YearCalendar),
            new(TimeStepPeriodEndBasisPairs.YearFinancial),
		];
    }

    private TimeStepPeriodEndBasisPairViewModel(TimeStepPeriodEndBasisPair pair)
    {
        Model = pair;
    }

    /// <summary>
    /// Returns the first index whose Model equals pair, or -1 when no element matches or the
    /// collection is empty.
    /// </summary>
    internal static int IndexOf(ObservableCollection<TimeStepPeriodEndBasisPairViewModel> viewModels, TimeStepPeriodEndBasisPair pair)
    {
        int i = -1;
        for (int index = 0; index < viewModels.Count; index++) {
            if (viewModels[index].Model.Equals(pair)) {
                return index;
            }
        }
        return i;
    }

    internal static void UpdateTime(ITimeNode? timeNode)
    {
        foreach (var viewModel in SharedTimeStepPeriodEndBasisPairs) {
            // With no time node, every pair is disabled.
            if (timeNode is null) {
                viewModel.IsEnabled = false;
            } else if (timeNode.IsMoreGranularThanMonthly) {
                viewModel.IsEnabled = viewModel.Model.TimeStep == timeNode.TimeStep;
            } else {
                viewModel.IsEnabled = viewModel.Model.TimeStep >= timeNode.TimeStep;
            }
        }
    }

	public override string ToString()
	{
        return Model.ToString();
	}
}
