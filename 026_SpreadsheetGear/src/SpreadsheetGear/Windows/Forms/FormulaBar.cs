// The WinForms FormulaBar, written for this build over the public SpreadsheetGear API of 024: bound
// to a WorkbookView (WorkbookView.FormulaBar), it shows the active cell's address and formula and
// enters what is typed into the cell through the view's edit path.
using System;
using System.Drawing;
using System.Windows.Forms;

namespace SpreadsheetGear.Windows.Forms
{
	/// <summary>
	/// A bar that shows and edits the formula of a <see cref="WorkbookView"/>'s active cell.
	/// </summary>
	public class FormulaBar : UserControl
	{
		public FormulaBar()
		{
			_address = new Label { Dock = DockStyle.Left, Width = 80, TextAlign = ContentAlignment.MiddleLeft, BorderStyle = BorderStyle.FixedSingle };
			_formula = new TextBox { Dock = DockStyle.Fill };
			_formula.KeyDown += Formula_KeyDown;
			_formula.TextChanged += Formula_TextChanged;
			Controls.Add(_formula);
			Controls.Add(_address);
			Height = _formula.PreferredHeight;
		}

		/// <summary>
		/// The view this bar belongs to; set through <see cref="WorkbookView.FormulaBar"/>.
		/// </summary>
		internal WorkbookView WorkbookView
		{
			get { return _view; }
			set
			{
				if (_view == value)
					return;
				_view = value;
				if (value != null)
					value.FormulaBar = this;
				ShowActiveCell();
			}
		}

		internal string AddressText => _address.Text;
		internal string FormulaText => _formula.Text;

		/// <summary>
		/// Shows the view's active cell: its address and its entry.
		/// </summary>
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

		private void Formula_TextChanged(object sender, EventArgs e)
		{
			// Typing into the bar starts an edit of the active cell; its handlers may refuse it.
			if (_showing || _view == null || _view.IsEditing)
				return;
			if (!_view.BeginEdit(_formula.Text, CellBeginEditReason.FormulaBar))
				ShowActiveCell();
		}

		private void Formula_KeyDown(object sender, KeyEventArgs e)
		{
			if (_view == null || !_view.IsEditing)
				return;
			if (e.KeyCode == Keys.Enter)
			{
				_view.Editor.Text = _formula.Text;
				_view.EndEdit(true);
				_view.Focus();
				e.Handled = e.SuppressKeyPress = true;
			}
			else if (e.KeyCode == Keys.Escape)
			{
				_view.EndEdit(false);
				_view.Focus();
				e.Handled = e.SuppressKeyPress = true;
			}
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && _view != null)
				_view.FormulaBar = null;
			base.Dispose(disposing);
		}

		private WorkbookView _view;
		private readonly Label _address;
		private readonly TextBox _formula;
		private bool _showing;
	}
}
