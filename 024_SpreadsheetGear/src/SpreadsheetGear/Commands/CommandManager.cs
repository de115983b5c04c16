// Creates and executes the commands of a workbook set (copy, paste, paste special) and keeps
// their undo history. Constructing one makes it the workbook set's command manager.
using System;
using System.Collections.Generic;

namespace SpreadsheetGear.Commands
{
	/// <summary>
	/// Commands created here share its CopiedRange: a copy sets it and a paste reads it, so a paste
	/// works only after a copy through the same manager.
	/// </summary>
	public class CommandManager
	{
		private readonly Stack<Command> undoStack = new Stack<Command>();

		public CommandManager(IWorkbookSet workbookSet)
		{
			if (workbookSet == null)
				throw new ArgumentNullException("workbookSet");
			WorkbookSet = workbookSet;
			// The manager registers itself only when the set is a NameBuilderContext; any other
			// IWorkbookSet is stored but not given this manager.
			var set = workbookSet as NameBuilderContext;
			if (set != null)
				set.CommandManager = this;
		}

		public IWorkbookSet WorkbookSet { get; }

		internal const String ClipboardIdKey = "SpreadsheetGearClipboardID";
		/// <summary>
		/// One id per process, shared by every manager, marks clipboard data this process wrote.
		/// </summary>
		private static readonly String ClipboardId = Guid.NewGuid().ToString();

		/// <summary>The range most recently copied by a copy command, pasted by the paste commands.</summary>
		internal IRange CopiedRange { get; set; }

		public virtual Command CreateCommandCopy(IRange range)
		{
			return new CopyCommand(this, range);
		}

		public virtual Command CreateCommandPaste(IRange range)
		{
			return new PasteCommand(this, range, PasteType.All, PasteOperation.None, false, false);
		}

		public virtual Command CreateCommandPasteSpecial(IRange range, PasteType pasteType, PasteOperation pasteOperation, bool skipBlanks, bool transpose)
		{
			return new PasteCommand(this, range, pasteType, pasteOperation, skipBlanks, transpose);
		}

		/// <summary>Executes the command; an undoable one goes on the undo stack, one without undo clears it.</summary>
		public bool Execute(Command command)
		{
			// A command that returns false leaves the undo history untouched, whatever its
			// UndoSupport.
			bool done = command.DoExecute();
			if (done)
			{
				// Ignore (copy) leaves the stack as it is, so copying does not block undoing
				// earlier commands. NoUndo (paste) drops every earlier step.
				switch (command.UndoSupport)
				{
					case CommandUndoSupport.Undo:
						undoStack.Push(command);
						break;
					case CommandUndoSupport.NoUndo:
						undoStack.Clear();
						break;
				}
			}
			return done;
		}

		public bool CanUndo
		{
			get { return undoStack.Count > 0; }
		}

		public bool Undo()
		{
			// Returns false on an empty stack. The command is popped even when DoUndo returns
			// false, so a failed undo is not retried.
			return undoStack.Count > 0 && undoStack.Pop().DoUndo();
		}

		private sealed class CopyCommand : Command
		{
			private readonly CommandManager manager;
			private readonly IRange range;

			/// <summary>
			/// The base constructor reads range.Worksheet.Workbook, so a null range throws before
			/// the command is created.
			/// </summary>
			internal CopyCommand(CommandManager manager, IRange range) : base(range.Worksheet.Workbook)
			{
				this.manager = manager;
				this.range = range;
			}

			public override String DisplayText { get { return "Copy"; } }

			public override CommandUndoSupport UndoSupport { get { return CommandUndoSupport.Ignore; } }

			/// <summary>The copy goes on the clipboard as text, marked with this process's SpreadsheetGearClipboardID.</summary>
			protected override bool Execute()
			{
				// The range is recorded on the manager so the paste commands can use it.
				manager.CopiedRange = range;
				var rows = new List<String>();
				// Cells are joined by tabs and rows by CRLF, with a trailing CRLF, so a 2x2 range
				// A,B / C,D gives "A\tB\r\nC\tD\r\n".
				for (int r = 0; r < range.RowCount; r++)
				{
					var cells = new List<String>();
					for (int c = 0; c < range.ColumnCount; c++)
						cells.Add(range[r, c].Text);
					rows.Add(String.Join("\t", cells));
				}
				var data = new System.Windows.Forms.DataObject();
				data.SetText(String.Join("\r\n", rows) + "\r\n");
				data.SetData(ClipboardIdKey, ClipboardId);
				// Passing true keeps the data on the clipboard after the application exits.
				System.Windows.Forms.Clipboard.SetDataObject(data, true);
				return true;
			}
		}

		private sealed class PasteCommand : Command
		{
			private readonly CommandManager manager;
			private readonly IRange range;
			private readonly PasteType pasteType;
			private readonly PasteOperation pasteOperation;
			private readonly bool skipBlanks;
			private readonly bool transpose;

			internal PasteCommand(CommandManager manager, IRange range, PasteType pasteType, PasteOperation pasteOperation, bool skipBlanks, bool transpose) : base(range.Worksheet.Workbook)
			{
				this.manager = manager;
				this.range = range;
				this.pasteType = pasteType;
				this.pasteOperation = pasteOperation;
				this.skipBlanks = skipBlanks;
				this.transpose = transpose;
			}

			public override String DisplayText { get { return "Paste"; } }

			public override CommandUndoSupport UndoSupport { get { return CommandUndoSupport.NoUndo; } }

			protected override bool Execute()
			{
				// Without a prior copy through this manager, a paste does nothing and returns
				// false, so Execute leaves the undo stack unchanged.
				if (manager.CopiedRange == null)
					return false;
				manager.CopiedRange.Copy(range, pasteType, pasteOperation, skipBlanks, transpose);
				return true;
			}
		}
	}
}
