/*
 * Drives Windows Forms spreadsheet controls against live workbooks. A view docked in a shown form
 * is painted to a bitmap and checked for dark pixels. Edits made through the view and its formula
 * bar are read back from the workbook under the view's lock, and simulated key messages move the
 * active cell. Further tests cover cancelled edits, typed entries, swapping the view's workbook,
 * the designer and explorer windows, and saving tree expansion state as XML.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using SpreadsheetGear;
using SpreadsheetGear.Windows.Forms;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace SpreadsheetGear.Windows.Forms.Tests
{
	// Run under Xvfb: xvfb-run -a dotnet test tests/SpreadsheetGear.Windows.Forms.Tests
	public class WorkbookViewTests
	{
		/// <summary>
		/// Builds a sheet with A1 = 2, A2 = 3, A3 = A1+A2 = 5 and the text "Total" in B1, used by
		/// most tests below.
		/// </summary>
		private static IWorkbook NewWorkbook()
		{
			IWorkbook workbook = Factory.GetWorkbook();
			IRange cells = workbook.Worksheets[0].Cells;
			cells["A1"].Value = 2.0;
			cells["A2"].Value = 3.0;
			cells["A3"].Formula = "=A1+A2";
			cells["B1"].Value = "Total";
			return workbook;
		}

		/// <summary>
		/// Looks for any pixel darker than 100 on all three channels, skipping a 2-pixel margin
		/// inside the bounds so the cell's edges are not counted; it returns at the first dark
		/// pixel, and a rectangle 4 pixels or less wide or high is never scanned and gives false.
		/// </summary>
		private static bool HasInk(Bitmap bitmap, Rectangle bounds)
		{
			for (int x = bounds.Left + 2; x < bounds.Right - 2; x++)
				for (int y = bounds.Top + 2; y < bounds.Bottom - 2; y++)
				{
					Color pixel = bitmap.GetPixel(x, y);
					if (pixel.R < 100 && pixel.G < 100 && pixel.B < 100)
						return true;
				}
			return false;
		}

		[Fact]
		public void FormWithViewShowsTheCellsOfTheWorkbook()
		{
			IWorkbook workbook = NewWorkbook();
			using (var form = new Form { Size = new Size(500, 300) })
			{
				var view = new WorkbookView(workbook) { Dock = DockStyle.Fill };
				form.Controls.Add(view);
				form.Show();
				// DoEvents lets the shown form process its pending messages before the view is
				// queried and drawn.
				Application.DoEvents();

				Assert.Same(workbook, view.ActiveWorkbook);
				Assert.Equal("$A$1", view.ActiveCell.Address);
				using (var bitmap = new Bitmap(view.Width, view.Height))
				{
					view.DrawToBitmap(bitmap, new Rectangle(Point.Empty, view.Size));
					// CellBounds takes a zero-based row, then column: (2, 0) is A3 showing 5, and
					// (4, 2) is C5, which holds nothing.
					Assert.True(HasInk(bitmap, view.CellBounds(2, 0)), "A3 shows its value");
					Assert.False(HasInk(bitmap, view.CellBounds(4, 2)), "C5 is empty");
				}
			}
		}

		[Fact]
		public void EditThroughTheViewChangesTheWorkbookAndRecalculates()
		{
			IWorkbook workbook = NewWorkbook();
			IWorksheet sheet = workbook.Worksheets[0];
			using (var form = new Form())
			{
				var bar = new FormulaBar { Dock = DockStyle.Top };
				// With the bar linked to the view it shows the active cell's formula, so selecting
				// A3 shows =A1+A2 rather than 5.
				var view = new WorkbookView(workbook) { Dock = DockStyle.Fill, FormulaBar = bar };
				form.Controls.Add(view);
				form.Controls.Add(bar);
				form.Show();
				IRange changed = null;
				view.RangeChanged += (s, e) => changed = e.Range;

				view.Select(sheet.Cells["A3"], sheet.Cells["A3"]);
				Assert.Equal("=A1+A2", bar.FormulaText);
				view.Select(sheet.Cells["A1"], sheet.Cells["A1"]);
				// BeginEdit returns true when the edit starts, and EndEdit(true) commits "10" to
				// A1.
				Assert.True(view.BeginEdit("10", CellBeginEditReason.KeyEvent));
				view.EndEdit(true);

				// The workbook is read while holding the view's lock, released in finally even if
				// an assertion fails; A3 recalculates to 10 + 3 = 13, and the RangeChanged handler
				// has recorded A1 as the changed range.
				view.GetLock();
				try
				{
					Assert.Equal(10.0, sheet.Cells["A1"].Value);
					Assert.Equal(13.0, sheet.Cells["A3"].Value);
				}
				finally
				{
					view.ReleaseLock();
				}
				Assert.Equal("$A$1", changed.Address);
			}
		}

		/// <summary>Sends keys as the system does: each to the control that has the focus.</summary>
		private static void Type(Control root, params Keys[] keys)
		{
			foreach (Keys key in keys)
			{
				// Each key goes to the root if it has focus, else to its first focused direct
				// child; First throws if no child has focus.
				Control target = root.Focused ? root : root.Controls.Cast<Control>().First(c => c.Focused);
				var down = Message.Create(target.Handle, 0x100, (IntPtr)key, IntPtr.Zero);
				// The message built as down reaches the window only if PreProcessControlMessage
				// did not mark it processed.
				if (target.PreProcessControlMessage(ref down) != PreProcessControlState.MessageProcessed)
					target.WindowTarget.OnMessage(ref down);
				// Digit keys also get a character message carrying the digit's character code, for
				// example Keys.D5 gives '5'.
				if (key >= Keys.D0 && key <= Keys.D9)
				{
					var ch = Message.Create(target.Handle, 0x102, (IntPtr)(int)(key - Keys.D0 + '0'), IntPtr.Zero);
					target.WindowTarget.OnMessage(ref ch);
				}
				// DoEvents after each key lets the view act on it before the next key is sent.
				Application.DoEvents();
			}
		}

		[Fact]
		public void KeysTypedAfterAnEditGoToTheGrid()
		{
			IWorkbook workbook = Factory.GetWorkbook();
			IRange cells = workbook.Worksheets[0].Cells;
			using (var form = new Form())
			{
				var view = new WorkbookView(workbook) { Dock = DockStyle.Fill };
				form.Controls.Add(view);
				form.Show();
				view.Focus();
				Application.DoEvents();

				// Each Enter commits and moves down one row, putting 5 in A1 and 7 in A2; Escape
				// drops the 8 being typed into A3, and Down then moves the active cell to A4.
				Type(view, Keys.D5, Keys.Enter, Keys.D7, Keys.Enter, Keys.D8, Keys.Escape, Keys.Down);
				Assert.Equal(5.0, cells["A1"].Value);
				Assert.Equal(7.0, cells["A2"].Value);
				Assert.Null(cells["A3"].Value);
				Assert.Equal("$A$4", view.ActiveCell.Address);
			}
		}

		[Fact]
		public void CancelledOrEscapedEditLeavesTheCell()
		{
			IWorkbook workbook = NewWorkbook();
			IRange a1 = workbook.Worksheets[0].Cells["A1"];
			var view = new WorkbookView(workbook);
			// Row is zero-based, so the handler cancels edits on the second sheet row, where
			// a1.Offset(1, 0) lies, and BeginEdit there returns false.
			view.CellBeginEdit += (s, e) => e.Cancel = e.ActiveCell.Row == 1;
			view.Select(a1.Offset(1, 0), a1.Offset(1, 0));
			Assert.False(view.BeginEdit("7", CellBeginEditReason.KeyEvent));

			view.Select(a1, a1);
			Assert.True(view.BeginEdit("7", CellBeginEditReason.KeyEvent));
			// On A1 the edit starts, but EndEdit(false) discards "7", leaving the 2 set by
			// NewWorkbook.
			view.EndEdit(false);
			Assert.Equal(2.0, a1.Value);
		}

		[Fact]
		public void EntriesAreTakenAsTyped()
		{
			IWorkbook workbook = NewWorkbook();
			IRange b2 = workbook.Worksheets[0].Cells["B2"];
			var view = new WorkbookView(workbook);
			// Enter parses the text as typed: a number, a boolean, a plain string, and an empty
			// string that leaves the cell with no value.
			view.Enter(b2, "12.5");
			Assert.Equal(12.5, b2.Value);
			view.Enter(b2, "TRUE");
			Assert.Equal(true, b2.Value);
			view.Enter(b2, "abc");
			Assert.Equal("abc", b2.Value);
			view.Enter(b2, "");
			Assert.Null(b2.Value);
		}

		[Fact]
		public void ClosedWorkbookLeavesTheViewForTheNextOne()
		{
			// As 005's MacroSheetBasics.CloseActiveSheet and MacroSheetLoader.LoadSheet use it.
			var view = new WorkbookView();
			// A view built without a workbook still has one; closing it under the view's lock
			// leaves the view with none.
			Assert.NotNull(view.ActiveWorkbook);
			view.GetLock();
			view.ActiveWorkbook.Close();
			view.ReleaseLock();
			Assert.Null(view.ActiveWorkbook);

			IWorkbook next = NewWorkbook();
			// Assigning a workbook also switches the view's workbook set to that workbook's set
			// and puts the active cell at A1.
			view.ActiveWorkbook = next;
			Assert.Same(next.WorkbookSet, view.ActiveWorkbookSet);
			Assert.Equal("$A$1", view.ActiveCell.Address);
		}

		[Fact]
		public void WorkbookDesignerOpensOnTheWorkbookSet()
		{
			IWorkbook workbook = NewWorkbook();
			// The designer is given only the workbook set and shows its workbook, where A3 reads 5
			// as built.
			using (var designer = new WorkbookDesigner(workbook.WorkbookSet))
			{
				designer.Show();
				Application.DoEvents();
				Assert.Same(workbook, designer.WorkbookView.ActiveWorkbook);
				Assert.Equal(5.0, designer.WorkbookView.ActiveWorksheet.Cells["A3"].Value);
			}
		}

		[Fact]
		public void WorkbookExplorerAddsAndDeletesSheets()
		{
			IWorkbook workbook = NewWorkbook();
			using (var explorer = new WorkbookExplorer(workbook.WorkbookSet))
			{
				// The explorer acts on the selected node: with the first top-level node selected,
				// AddWorksheet adds a second sheet; after Reload the selection is the new sheet's
				// node, and DeleteItem removes that sheet again.
				explorer.Tree.SelectedNode = explorer.Tree.Nodes[0];
				explorer.AddWorksheet();
				Assert.Equal(2, workbook.Worksheets.Count);
				explorer.Reload();
				Assert.Equal(workbook.Worksheets[1].Name, explorer.Tree.SelectedNode.Text);
				explorer.DeleteItem();
				Assert.Equal(1, workbook.Worksheets.Count);
			}
		}

		[Fact]
		public void TreeStateWithTwoExpandedBooksIsKept()
		{
			var tree = new TreeView();
			for (int i = 1; i <= 2; i++)
			{
				// Both book nodes share the Name "Workbook" and both children the Name
				// "Worksheet", and each book is expanded before the state is captured with the
				// first book's sheet selected.
				var book = new TreeNode("Book" + i) { Name = "Workbook" };
				book.Nodes.Add(new TreeNode("Sheet1") { Name = "Worksheet" });
				tree.Nodes.Add(book);
				book.Expand();
			}
			tree.SelectedNode = tree.Nodes[0].Nodes[0];
			var state = new TreeViewState();
			state.Capture(tree);

			// The state passes through ToXml and FromXml before Restore, so the assertions check
			// what survives serialization; GetSelectedNode returns the very node object that was
			// selected.
			TreeViewState saved = TreeViewState.FromXml(state.ToXml());
			Assert.NotNull(saved);
			tree.CollapseAll();
			saved.Restore(tree);
			Assert.True(tree.Nodes[0].IsExpanded);
			Assert.Same(tree.Nodes[0].Nodes[0], saved.GetSelectedNode());
		}
	}
}
