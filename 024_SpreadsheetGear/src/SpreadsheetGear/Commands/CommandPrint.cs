/*
 * Describes a print request for a derived command to carry out: either one sheet with a PrintWhat
 * choice, or a collection of printable objects, plus flags for preview and for showing the print
 * dialog. Both constructors call Init with the workbook of the chosen sheet.
 */
namespace SpreadsheetGear.Commands
{
	public abstract class CommandPrint : Command
	{
		public CommandPrint(ISheet sheet, Printing.PrintWhat printWhat, bool printPreview, bool showPrintDialog)
		{
			Init(sheet.Workbook);
			_sheet = sheet;
			_printWhat = printWhat;
			_printPreview = printPreview;
			_showPrintDialog = showPrintDialog;
		}

		/// <summary>
		/// Only the first item decides the sheet: a sheet itself, a range's worksheet or a chart's
		/// sheet; any other first item throws. An empty collection leaves the sheet null, so the
		/// Init call then throws.
		/// </summary>
		public CommandPrint(System.Collections.Generic.ICollection<IPrintable> printables, bool printPreview, bool showPrintDialog)
		{
			foreach (var printable in printables)
			{
				if (printable is ISheet)
				{
					_sheet = (ISheet)printable;
					break;
				}
				else if (printable is IRange)
				{
					_sheet = ((IRange)printable).Worksheet;
					break;
				}
				else if (printable is Charts.IChart)
				{
					_sheet = ((Charts.IChart)printable).Sheet;
					break;
				}
				else
					throw new System.InvalidOperationException("Invalid printable object.");
			}

			Init(_sheet.Workbook);
			_printables = printables;
			_printPreview = printPreview;
			_showPrintDialog = showPrintDialog;
		}

		public override string DisplayText
		{
			get 
			{ 
				return "Print";
			}
		}

		public bool IsPrintPreview
		{
			get 
			{ 
				return _printPreview;
			}
		}

		public bool IsShowPrintDialog
		{
			get 
			{ 
				return _showPrintDialog;
			}
		}

		public System.Collections.Generic.ICollection<IPrintable> Printables
		{
			get 
			{ 
				return _printables; 
			}
		}

		public Printing.PrintWhat PrintWhat
		{
			get 
			{
				return _printWhat;
			}
		}

		public ISheet Sheet
		{
			get 
			{
				return _sheet;
			}
		}

		public override CommandUndoSupport UndoSupport
		{
			get 
			{
				return CommandUndoSupport.Ignore;
			}
		}

		/// <summary>
		/// Stays null when built from a sheet.
		/// </summary>
		System.Collections.Generic.ICollection<IPrintable> _printables;
		ISheet _sheet;
		/// <summary>
		/// Left at its default value when built from printables.
		/// </summary>
		Printing.PrintWhat _printWhat;
		bool _printPreview;
		bool _showPrintDialog;
	}
}
