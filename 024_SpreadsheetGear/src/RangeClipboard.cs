/*
 * Cuts, copies and pastes cell ranges through a host clipboard interface, keeping process-wide
 * static state about the last copy. Copy and Cut snapshot the source into a private workbook set
 * and return an action that, when run, publishes the data and records the snapshot. The published
 * data is BIFF8 bytes when the host supports binary data, plus text and an ID. PasteAsync first
 * checks that the system clipboard still holds that snapshot and drops the snapshot if not. It
 * then pastes from the snapshot, a BIFF8 stream or plain text, in that order. The shape predicates
 * return false, so the shape methods throw.
 */
using System;
using System.IO;
using System.Threading.Tasks;
using SpreadsheetGear;
using SpreadsheetGear.Commands;
using SpreadsheetGear.Shapes;

internal class RangeClipboard
{
	internal static string Biff8Format = "Biff8";

	internal static string ClipboardIdKey = "SpreadsheetGearClipboardID";

	/// <summary>
	/// Snapshot range living in its own workbook set; ClearClipboard disposes that set before
	/// dropping the reference.
	/// </summary>
	private static IRange copiedRange;

	/// <summary>
	/// Source of the pending cut; PasteRange sets it to null after the first area copied through
	/// CopyTo.
	/// </summary>
	private static IRange cutRange;

	/// <summary>
	/// Set only when the host lacks binary clipboard support; CanPasteAsync compares it with the
	/// current clipboard text to tell whether the snapshot is still current.
	/// </summary>
	private static string copiedText;

	/// <summary>
	/// One lazily created GUID for the whole process, written with each copy so CanPasteAsync can
	/// recognize content this class placed.
	/// </summary>
	private static string clipboardId;

	internal static IRange CopiedRange()
	{
		return copiedRange;
	}

	internal static IRange CutRange()
	{
		return cutRange;
	}

	internal static void SetCutRange(IRange range)
	{
		cutRange = range;
	}

	internal static bool CanCutShapes(IShapeRange shapes)
	{
		return false;
	}

	internal static bool CanCopyShapes(IShapeRange shapes)
	{
		return false;
	}

	internal static bool CanPasteShapes(IShapeRange shapes)
	{
		return false;
	}

	internal static void CutShapes(IShapeRange shapes)
	{
		if (!CanCutShapes(shapes))
		{
			throw new InvalidOperationException("Unable to cut.");
		}
	}

	internal static void CopyShapes(IShapeRange shapes)
	{
		if (!CanCopyShapes(shapes))
		{
			throw new InvalidOperationException("Unable to copy.");
		}
	}

	internal static void PasteShapes(IShapeRange shapes)
	{
		if (!CanPasteShapes(shapes))
		{
			throw new InvalidOperationException("Unable to paste.");
		}
	}

	internal static bool CanCut(ICommandPrintHost clipboard, IRange range)
	{
		if (clipboard != null)
		{
			return range != null;
		}
		return false;
	}

	internal static bool CanCopy(ICommandPrintHost clipboard, IRange range)
	{
		if (clipboard != null)
		{
			return range != null;
		}
		return false;
	}

	/// <summary>
	/// Drops the cached snapshot when the clipboard ID (binary hosts) or text (other hosts) no
	/// longer matches, so a later paste falls back to the clipboard's own data. The result depends
	/// only on range being non-null.
	/// </summary>
	internal static async Task<bool> CanPasteAsync(ICommandPrintHost clipboard, IRange range)
	{
		if (copiedRange != null)
		{
			if (clipboard.SupportsBinaryClipboard())
			{
				string id = clipboard.GetData(ClipboardIdKey) as string;
				if (id == null || id != ClipboardId())
				{
					ClearClipboard();
				}
			}
			else
			{
				string text = await TaskRunner.RunWith<string>(clipboard.ClipboardContext(), clipboard.GetTextAsync());
				if (text == null || !string.Equals(copiedText, text))
				{
					ClearClipboard();
				}
			}
		}
		return range != null;
	}

	internal static Action Cut(Command command, IRange range)
	{
		if (!CanCut(command.CommandManagerDelegate, range))
		{
			throw new InvalidOperationException("Unable to cut.");
		}
		RangeUtil.Unwrap(range).EnsureValid();
		return CopyToClipboard(command, range, true);
	}

	internal static Action Copy(Command command, IRange range)
	{
		if (!CanCopy(command.CommandManagerDelegate, range))
		{
			throw new InvalidOperationException("Unable to copy.");
		}
		RangeUtil.Unwrap(range).EnsureValid();
		return CopyToClipboard(command, range, false);
	}

	/// <summary>
	/// Clipboard access is bracketed by Begin/EndClipboardAccess, with the end in finally so it
	/// runs even when a check or paste throws. Each paste body runs through
	/// WorkbookSet.InvokeAsync.
	/// </summary>
	internal static async Task PasteAsync(UiContext context, Command command, IRange range, PasteType pasteType, PasteOperation operation, bool skipBlanks, bool transpose)
	{
		ICommandPrintHost clipboard = command.CommandManagerDelegate;
		bool canPaste = false;
		if (clipboard != null)
		{
			clipboard.BeginClipboardAccess();
			try
			{
				canPaste = await TaskRunner.AwaitResult<bool>(context, CanPasteAsync(clipboard, range));
				if (canPaste)
				{
					if (copiedRange != null)
					{
						await TaskRunner.AwaitTask(context, command.WorkbookSet.InvokeAsync(context, () => PasteRange(copiedRange, range, pasteType, operation, skipBlanks, transpose)));
					}
					else
					{
						Stream stream = await TaskRunner.AwaitResult<object>(context, clipboard.GetDataAsync(Biff8Format)) as Stream;
						if (stream != null)
						{
							await TaskRunner.AwaitTask(context, command.WorkbookSet.InvokeAsync(context, () => PasteStream(command, range, pasteType, operation, skipBlanks, transpose, stream)));
						}
						else
						{
							string text = await TaskRunner.AwaitResult<string>(context, clipboard.GetTextAsync());
							if (text != null)
							{
								await TaskRunner.AwaitTask(context, command.WorkbookSet.InvokeAsync(context, () => PasteText(range, text)));
							}
						}
					}
				}
			}
			finally
			{
				clipboard.EndClipboardAccess();
			}
		}
		// When pasting was allowed but the clipboard held neither a stream nor text, nothing is
		// pasted and no exception is thrown.
		if (!canPaste)
		{
			throw new InvalidOperationException("Unable to paste.");
		}
	}

	/// <summary>
	/// Pastes tab- and newline-separated text starting at the active selection's top-left cell, in
	/// two passes over the text. The first pass only measures the block, and the second writes the
	/// cells. Example: "a\tb\r\nc" from row 0, column 0 measures lastRow 1 and lastColumn 1, so a
	/// 2x2 target is prepared. CR, LF and CRLF each end one row.
	/// </summary>
	private static void PasteText(IRange range, string text)
	{
		WorksheetImpl.CellAddress selection = RangeUtil.Unwrap(range.Worksheet.WindowInfo.RangeSelection);
		selection.EnsureValid();
		WorksheetImpl worksheet = selection.ParentSheet();
		int firstRow = selection.Row;
		int lastRow = firstRow;
		int firstColumn = selection.Column;
		int lastColumn = firstColumn;
		WorksheetImpl.CellAddress target = null;
		int row = firstRow;
		int column = firstColumn;
		int start = 0;
		int index = 0;
		while (true)
		{
			char c = index < text.Length ? text[index] : '\0';
			bool endsCell = c == '\0' || c == '\t' || c == '\n' || c == '\r';
			// A cell also ends after 32767 characters without a delimiter; the rest then continues
			// on the next row through the branch that advances the row for an ordinary character.
			if (!endsCell && index - start != 32767)
			{
				index++;
				continue;
			}
			if (start < index)
			{
				if (row > lastRow)
				{
					lastRow = row;
				}
				// Cells are written only on the second pass, after target has been created.
				if (target != null)
				{
					bool success;
					worksheet.SetCellText(row, column, text.Substring(start, index - start), ReferenceStyle.A1, out success, false);
				}
			}
			else if (c != '\0' && row > lastRow)
			{
				// An empty field followed by a delimiter still extends the row count. An empty
				// field at the very end does not, so a trailing newline adds no row.
				lastRow = row;
			}
			if (c == '\t')
			{
				index++;
				column++;
				if (column > lastColumn)
				{
					lastColumn = column;
				}
			}
			else if (c == '\r' || c == '\n')
			{
				index++;
				row++;
				column = firstColumn;
				if (c == '\r' && index < text.Length && text[index] == '\n')
				{
					index++;
				}
			}
			else if (c != '\0')
			{
				row++;
				column = firstColumn;
			}
			else if (target == null)
			{
				// First pass reached the end of the text. The measured block is bounds-checked,
				// prepared and selected, and scanning restarts at index 0 to write the cells.
				if (!RangeUtil.IsValid(firstRow, firstColumn, lastRow, lastColumn))
				{
					throw new InvalidOperationException("Pasting would extend beyond worksheet bounds.");
				}
				target = RangeUtil.Unwrap(worksheet.Cells[firstRow, firstColumn, lastRow, lastColumn]);
				SaveStateForPaste(target);
				target.PrepareForPaste();
				target.Select();
				start = (index = 0);
				row = firstRow;
				column = firstColumn;
			}
			else
			{
				// Second pass reached the end of the text.
				target.Commit(RangeAction.Paste);
				return;
			}
			start = index;
		}
	}

	/// <summary>
	/// Opens BIFF8 clipboard bytes in a temporary workbook set with recalculation off. It
	/// recalculates the first worksheet once and pastes from it; the using block disposes the
	/// temporary set afterward.
	/// </summary>
	private static void PasteStream(Command command, IRange range, PasteType pasteType, PasteOperation operation, bool skipBlanks, bool transpose, Stream stream)
	{
		IWorkbookSet workbookSet = NameBuilderContext.Factory().CreateWorkbookSet(range.WorkbookSet.Culture);
		workbookSet.NeverRecalc = true;
		IWorkbook workbook = workbookSet.Workbooks.OpenFromStream(stream);
		workbook.FullName = "__biff8";
		using (workbook.WorkbookSet)
		{
			WorksheetImpl worksheet = (WorksheetImpl)workbook.Worksheets[0];
			IRange selection = worksheet.Window().RangeSelection;
			worksheet.Recalculate();
			CellIndex usedRange = worksheet.UsedRange();
			CellIndex selectedRange = new CellIndex(selection.Row, selection.Column, selection.Row + selection.RowCount - 1, selection.Column + selection.ColumnCount - 1);
			// The saved selection is the source when it covers every used cell; otherwise the used
			// range is the source.
			IRange source = ((!selectedRange.Contains(usedRange)) ? worksheet.Cells[usedRange.FirstRow(), usedRange.FirstColumn(), usedRange.LastRow(), usedRange.LastColumn()] : selection);
			PasteRange(source, range, pasteType, operation, skipBlanks, transpose);
		}
	}

	/// <summary>
	/// Copies source into each destination area and then selects all pasted areas, with the active
	/// cell at the first area's top-left. Each area is sized to the source, with rows and columns
	/// swapped when transposing. An area is kept larger only when it is a whole multiple of the
	/// source. Example: a 2-row source into a 6-row area fills 6 rows; into a 5-row area it fills
	/// 2.
	/// </summary>
	private static void PasteRange(IRange source, IRange destination, PasteType pasteType, PasteOperation operation, bool skipBlanks, bool transpose)
	{
		string text = null;
		for (int i = 0; i < destination.AreaCount; i++)
		{
			WorksheetImpl.CellAddress area = RangeUtil.Unwrap(destination.GetArea(i));
			int num = ((!transpose) ? source.RowCount : source.ColumnCount);
			if (area.RowCount > num && (area.RowCount % num) == 0)
			{
				num = area.RowCount;
			}
			int num2 = (transpose ? source.RowCount : source.ColumnCount);
			if (area.ColumnCount > num2 && (area.ColumnCount % num2) == 0)
			{
				num2 = area.ColumnCount;
			}
			area = RangeUtil.Unwrap(area[0, 0, num - 1, num2 - 1]);
			SaveStateForPaste(area);
			if (text == null)
			{
				text = area.Address;
			}
			else
			{
				text = text + area.GetWorkbook().Settings().ListSeparator().ToString() + area.Address;
			}
			// A plain paste with no pending cut uses the direct Copy. Other pastes go through
			// CopyTo, which also receives the cut source; later areas then see no cut range.
			if (pasteType != PasteType.All || operation != PasteOperation.None || skipBlanks || transpose || cutRange != null)
			{
				RangeUtil.Unwrap(source).CopyTo((IRange)area, pasteType, operation, skipBlanks, transpose, RangeUtil.Unwrap(cutRange));
				cutRange = null;
			}
			else
			{
				source.Copy((IRange)area);
			}
		}
		// The joined addresses, separated by the workbook's list separator, select every pasted
		// area at once.
		IRange range2 = destination.Worksheet.Cells[text];
		IRange range3 = range2[0, 0];
		destination.Worksheet.WindowInfo.SetSelection(range2, range3, 0);
	}

	private static void SaveStateForPaste(WorksheetImpl.CellAddress address)
	{
		CommandRange.PasteSpecial pasteSpecial = WorkbookContext.Get(address.GetWorkbook(), true).CommandManager().ExecutingCommand as CommandRange.PasteSpecial;
		if (pasteSpecial != null)
		{
			pasteSpecial.SaveRangeStateForPaste(address, copiedRange, cutRange);
		}
	}

	/// <summary>
	/// Copies range into a new workbook set attached to the source workbook, at the same row and
	/// column coordinates. It also builds BIFF8 bytes when supported and the clipboard text. The
	/// system clipboard is not touched until the returned action runs.
	/// </summary>
	private static Action CopyToClipboard(Command command, IRange range, bool cut)
	{
		WorksheetImpl.CellAddress source = RangeUtil.Unwrap(range);
		NameBuilderContext workbookSet = (NameBuilderContext)NameBuilderContext.Factory().CreateWorkbookSet(range.WorkbookSet.Culture);
		workbookSet.NeverRecalc = true;
		workbookSet.AttachSource(source.GetWorkbook());
		IWorkbook workbook = workbookSet.WorkbookList().AddDefault();
		workbook.FullName = "__clipboard";
		IWorksheet worksheet = workbook.Worksheets[0];
		int row = range.Row;
		int num = row + range.RowCount - 1;
		int column = range.Column;
		int num2 = column + range.ColumnCount - 1;
		// With a row filter, the snapshot keeps only as many rows as are visible, starting at the
		// first visible row. Example: rows 10 to 19 with 4 visible, the first at 12, give
		// clipboard rows 12 to 15.
		if (source.ParentSheet().HasRowFilter())
		{
			int num3 = source.ParentSheet().VisibleRowCount(row, num);
			if (num3 != 0)
			{
				int num4 = source.ParentSheet().FirstVisibleRow(row, num);
				if (num4 <= num)
				{
					row = num4;
				}
				num = row + num3 - 1;
			}
		}
		IRange clipboardRange = worksheet.Cells[row, column, num, num2];
		CopyAll(range, clipboardRange);
		if (!range.IsEntireColumns)
		{
			range.Copy(clipboardRange, PasteType.ColumnWidths, PasteOperation.None, false, false);
		}
		clipboardRange.Select();
		ICommandPrintHost clipboard = command.CommandManagerDelegate;
		bool supportsBinary = clipboard.SupportsBinaryClipboard();
		MemoryStream data;
		if (supportsBinary)
		{
			data = new MemoryStream();
			WorkbookImpl workbookImpl = (WorkbookImpl)workbook;
			// The flag is reset in finally so a failed save does not leave the workbook in
			// clipboard-saving mode.
			workbookImpl.SavingToClipboard = true;
			try
			{
				workbook.SaveToStream(data, FileFormat.Excel8);
			}
			finally
			{
				workbookImpl.SavingToClipboard = false;
			}
		}
		else
		{
			data = null;
		}
		string text = RangeUtil.Unwrap(range).ToClipboardText();
		// ClearClipboard sets cutRange to null, so the new cut source is recorded only after
		// clearing.
		if (cut)
		{
			source.MarkAsCut(source.CellRange().Clone());
			ClearClipboard();
			cutRange = range;
		}
		else
		{
			ClearClipboard();
		}
		// copiedRange and copiedText take the new snapshot only when the caller runs this action.
		return () =>
		{
			clipboard.SetData((object)data, text, ClipboardId());
			copiedRange = clipboardRange;
			if (!supportsBinary)
			{
				copiedText = text;
			}
		};
	}

	/// <summary>
	/// Disposes the snapshot's workbook set and forgets the cut and text with it; does nothing when
	/// no snapshot exists.
	/// </summary>
	private static void ClearClipboard()
	{
		if (copiedRange != null)
		{
			copiedRange.WorkbookSet.Dispose();
			cutRange = null;
			copiedRange = null;
			copiedText = null;
		}
	}

	private static string ClipboardId()
	{
		if (clipboardId == null)
		{
			clipboardId = Guid.NewGuid().ToString();
		}
		return clipboardId;
	}

	private static void CopyAll(IRange source, IRange destination)
	{
		source.Copy(destination, PasteType.All, PasteOperation.None, false, false);
	}
}
