/*
 * Code-behind for the report editor, chiefly keeping the multi-select Timebase combo box, the view
 * model's SelectedTimeBasePairs and the report model's TimeStepYearEndBasisPairs in step. The
 * control is filled from the view model on load and, after load, on each DataContext change. While
 * it is being filled, a flag makes the selection handler ignore the resulting events. User
 * selection changes flow back into both collections. A report that still has its default title
 * gets the title box focused with its text selected.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using ModelMaker;
using FenbeRo;
using Syncfusion.Data.Extensions;
using Syncfusion.Windows.Tools.Controls;
using UINext.ViewModels;

namespace UINext.Views
{
    /// <summary>
    /// Interaction logic for ReportView.xaml
    /// </summary>
    public partial class ReportView
    {
        /// <summary>
        /// Backs DeselectAllCommand so it can be bound from XAML; defaults to null.
        /// </summary>
        public static readonly DependencyProperty DeselectAllCommandProperty = DependencyProperty.Register("DeselectAllCommand", typeof (ICommand), typeof (ReportView), new PropertyMetadata(default(ICommand)));

        /// <summary>
        /// True only while RefreshTimebaseSelectedItems is replacing the control's selection, so
        /// the echoed SelectionChanged events do not write back into the view model.
        /// </summary>
        private bool _refreshingTimebaseSelectedItems;

        public ReportView()
        {
            InitializeComponent();
            Loaded += ReportView_Loaded;
        }

        private void ReportView_Loaded(object sender, RoutedEventArgs e)
        {
            var viewModel = DataContext as ReportViewModel;
            if (viewModel != null)
            {
                RefreshTimebaseSelectedItems(viewModel);
            }
            if (viewModel != null && viewModel.HasDefaultTitle)
            {
                ReportTitle.Focus();
                // Selecting the text is queued on the dispatcher so it runs after focus handling
                // has finished and is not undone by it.
                ReportTitle.Dispatcher.BeginInvoke(new Action(
                    () =>
                    {
                        ReportTitle.SelectAll();
                    }
                    ));
            }

        }

        public ICommand DeselectAllCommand
        {
            get { return (ICommand) GetValue(DeselectAllCommandProperty); }
            set { SetValue(DeselectAllCommandProperty, value); }
        }

        private void RefreshTimebaseSelectedItems(ReportViewModel viewModel)
        {
            _refreshingTimebaseSelectedItems = true;
            // A new collection is built from the view model's pairs, so the control does not hold
            // the view model's own list.
            Timebase.SelectedItems = new ObservableCollection<TimeStepPeriodEndBasisPairViewModel>(viewModel.SelectedTimeBasePairs);
            _refreshingTimebaseSelectedItems = false;
        }

        private void ReportView_OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Before Loaded, the Loaded handler performs the first refresh itself.
            if (!IsLoaded) return;
            var viewModel = DataContext as ReportViewModel;
            if (viewModel != null)
            {
                RefreshTimebaseSelectedItems(viewModel);
            }
        }

        private void Timebase_OnSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (_refreshingTimebaseSelectedItems)
            {
                return;
            }
            var timebase = (ComboBoxAdv) sender;
            var viewModel = (ReportViewModel) DataContext;
            var report = viewModel.Model;
            var selectedPairs = viewModel.SelectedTimeBasePairs;
            // An empty selection is refused with a message, and neither the view model nor the
            // report is updated.
            if (!timebase.SelectedItems.ToList<object>().Any())
            {
                MessageBox.Show("At least one time basis must be selected.", "Calmeto", MessageBoxButton.OK, MessageBoxImage.Hand);
                return;
            }
            // Example: selected {A, B}; the user clears B and ticks C, so RemovedItems is {B},
            // AddedItems is {C} and selectedPairs becomes {A, C}.
            foreach (TimeStepPeriodEndBasisPairViewModel removedItem in e.RemovedItems)
            {
                if (selectedPairs.Contains(removedItem))
                {
                    selectedPairs.Remove(removedItem);
                }
            }
            // The Contains checks keep selectedPairs free of duplicates when an item is reported
            // more than once.
            foreach (TimeStepPeriodEndBasisPairViewModel item in e.AddedItems)
            {
                if (!selectedPairs.Contains(item))
                {
                    selectedPairs.Add(item);
                }
            }

            // Adds the model of every selected pair that the report lacks, such as C's in the
            // example.
            foreach (var item in selectedPairs)
            {
                if (!report.TimeStepYearEndBasisPairs.Contains(item.Model))
                {
                    report.TimeStepYearEndBasisPairs.Add(item.Model);
                }
            }

            //Now figure out which were removed
            foreach (var item in report.TimeStepYearEndBasisPairs.ToList())
            {
                // Maps each model pair back to its view model in TimeBasePairs by index, then
                // removes it from the report when that view model is no longer selected, dropping
                // B's model in the example.
                if (!selectedPairs.Contains(viewModel.TimeBasePairs[TimeStepPeriodEndBasisPairViewModel.IndexOf(viewModel.TimeBasePairs, item)]))
                {
                    report.TimeStepYearEndBasisPairs.Remove(item);
                }
            }
        }
    }
}
