// Undoable actions on a workbook, executed through a CommandManager.
using System;

namespace SpreadsheetGear.Commands
{
	/// <summary>
	/// Base class for workbook actions. Subclasses supply Execute and, if they can be undone, Undo;
	/// CommandManager reaches them only through DoExecute and DoUndo.
	/// </summary>
	public abstract class Command
	{
		private IWorkbook workbook;

		protected Command()
		{
		}

		protected Command(IWorkbook workbook)
		{
			Init(workbook);
		}

		/// <summary>
		/// Lets a subclass built with the parameterless constructor bind its workbook later. A null
		/// workbook throws.
		/// </summary>
		protected void Init(IWorkbook workbook)
		{
			if (workbook == null)
				throw new ArgumentNullException("workbook");
			this.workbook = workbook;
		}

		public IWorkbook Workbook
		{
			get { return workbook; }
		}

		public abstract String DisplayText { get; }

		public virtual CommandUndoSupport UndoSupport
		{
			get { return CommandUndoSupport.Undo; }
		}

		protected abstract bool Execute();

		protected virtual bool Undo()
		{
			return false;
		}

		internal bool DoExecute()
		{
			return Execute();
		}

		internal bool DoUndo()
		{
			return Undo();
		}
	}
}
