/*
 * Supplies the Windows Forms versions of the command objects that CommandManagerBase uses. Each
 * Create method builds a Forms-specific cell, handler, source or target bound to this manager or
 * to an owner the base exposes. NewCommand maps a dialog control type to the command that shows
 * that dialog.
 */
using SG = SpreadsheetGear;
using SGC = SpreadsheetGear.Commands;
using SGWF = SpreadsheetGear.Windows.Forms;
using System.Windows.Forms;

namespace SpreadsheetGear.Windows.Forms
{
	internal class CommandManager : CommandManagerBase
	{
		#region Constructor
		internal CommandManager(CommandInterface owner) : base(owner) { }

		internal override CommandCell CreateCommandCell() => new SheetCommandCell(base.CellOwner, this);

		/// <summary>
		/// Returns null for AutoFilterTop10Dialog, DataSeriesDialog, FindReplaceDialog, GotoDialog
		/// and any type not listed, so callers must handle getting no command.
		/// </summary>
		internal override DialogCommand NewCommand(ControlType commandType)
		{
			switch (commandType)
			{
				case ControlType.About:
					return new AboutCommand(UIManager, this);
				case ControlType.AutoFilterCustomDialog:
					return new AutoFilterCustomDialogCommand(UIManager, this);
				case ControlType.ColumnWidthDialog:
					return new ColumnWidthDialogCommand(UIManager, this);
				case ControlType.DeleteDialog:
					return new DeleteCellsDialogCommand(UIManager, this);
				case ControlType.GoalSeekDialog:
					return new GoalSeekDialogCommand(UIManager, this);
				case ControlType.AutoFilterTop10Dialog:
				case ControlType.DataSeriesDialog:
				case ControlType.FindReplaceDialog:
				case ControlType.GotoDialog:
					return null;
				default:
					return null;
			}
		}

		internal override CommandHandler CreateCommandHandler() => new FormsCommandHandler(this);

		internal override CommandSource CreateCommandSource() => new FormsCommandSource(base.SourceOwner);

		internal override CommandTarget CreateCommandTarget() => new FormsCommandTarget(base.TargetOwner, this);
		#endregion
	}
}
