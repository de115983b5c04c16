// The WPF FormulaBar, written for this build over the public SpreadsheetGear API of 024: it shows
// the active cell's address and formula of its WorkbookView and enters what is typed through the
// view's edit path. Compiled only: Mono has no WPF.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;

namespace SpreadsheetGear.Windows.Controls
{
	/// <summary>
	/// A bar that shows and edits the formula of a <see cref="WorkbookView"/>'s active cell.
	/// </summary>
	public class FormulaBar : UserControl
	{
		public FormulaBar()
		{
			_address = new TextBlock { Width = 80, Margin = new Thickness(2, 0, 4, 0), VerticalAlignment = VerticalAlignment.Center };
			_formula = new TextBox();
			_formula.TextChanged += Formula_TextChanged;
			_formula.PreviewKeyDown += Formula_PreviewKeyDown;
			var panel = new DockPanel();
			DockPanel.SetDock(_address, Dock.Left);
			panel.Children.Add(_address);
			panel.Children.Add(_formula);
			Content = panel;
			Loaded += FormulaBar_Loaded;
		}

		/// <summary>
		/// The view this bar shows; when none is set, the first WorkbookView beside the bar in its
		/// panel is taken once the bar is loaded (as 029's PreviewPane places the two).
		/// </summary>
		public WorkbookView WorkbookView
		{
			get { return _view; }
			set
			{
				_view?.Attach(null);
				_view = value;
				_view?.Attach(this);
				ShowActiveCell();
			}
		}

		private void FormulaBar_Loaded(object sender, RoutedEventArgs e)
		{
			if (_view != null || !(VisualTreeHelper.GetParent(this) is Panel parent))
				return;
			foreach (UIElement child in parent.Children)
				if (child is WorkbookView view)
				{
					WorkbookView = view;
					break;
				}
		}

		internal void ShowActiveCell()
		{
			_showing = true;
			try
			{
				IRange cell = _view?.ActiveCell;
				if (cell == null)
				{
					_address.Text = _formula.Text = "";
					return;
				}
				_view.ActiveWorkbookSet.GetLock();
				try
				{
					_address.Text = cell.GetAddress(false, false, ReferenceStyle.A1, false, null);
					_formula.Text = WorkbookView.EntryText(cell);
				}
				finally
				{
					_view.ActiveWorkbookSet.ReleaseLock();
				}
			}
			finally
			{
				_showing = false;
			}
		}

		private void Formula_TextChanged(object sender, TextChangedEventArgs e)
		{
			if (_showing || _view == null || _view.IsEditing)
				return;
			if (!_view.BeginEdit(_formula.Text, false))
				ShowActiveCell();
		}

		private void Formula_PreviewKeyDown(object sender, KeyEventArgs e)
		{
			if (_view == null || !_view.IsEditing)
				return;
			if (e.Key == Key.Enter)
			{
				_view.EditText = _formula.Text;
				_view.EndEdit(true);
				e.Handled = true;
			}
			else if (e.Key == Key.Escape)
			{
				_view.EndEdit(false);
				e.Handled = true;
			}
		}

		private WorkbookView _view;
		private readonly TextBlock _address;
		private readonly TextBox _formula;
		private bool _showing;
	}
}
