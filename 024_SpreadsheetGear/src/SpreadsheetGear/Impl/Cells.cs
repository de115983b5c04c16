// Values of NPOI cells and evaluation results as the API gives them: double, String, bool,
// ValueError, or null for an empty cell.
using System;
using System.Collections;
using System.Collections.Generic;
using NPOI.SS.Formula.Eval;
using NPOI.SS.UserModel;

namespace SpreadsheetGear
{
	/// <summary>
	/// Read and FromEval give the same shapes, so a cell and an evaluation result look alike to
	/// callers; Write and ToEval go the other way.
	/// </summary>
	internal static class Cells
	{
		/// <summary>
		/// errors and codes are parallel arrays: the code at a position belongs to the ValueError
		/// at the same position, so both lookups below depend on the two staying the same length
		/// and order.
		/// </summary>
		static readonly ValueError[] errors = { ValueError.Null, ValueError.Div0, ValueError.Value, ValueError.Ref, ValueError.Name, ValueError.Num, ValueError.NA };
		static readonly byte[] codes = { 0x00, 0x07, 0x0F, 0x17, 0x1D, 0x24, 0x2A };

		internal static ValueError ErrorOf(int code)
		{
			// The int is cast to byte before the search, so only its low eight bits are compared;
			// a code found in neither position reads as ValueError.Value.
			int i = Array.IndexOf(codes, (byte)code);
			return i < 0 ? ValueError.Value : errors[i];
		}

		internal static byte CodeOf(ValueError error)
		{
			// The reverse of ErrorOf: the position of the error in errors picks the code at that
			// same position in codes.
			return codes[Array.IndexOf(errors, error)];
		}

		internal static object Read(ICell cell, WorkbookImpl workbook)
		{
			if (cell == null)
				return null;
			CellType type = cell.CellType;
			if (type == CellType.Formula)
			{
				// A formula cell is refreshed through the workbook first, and its cached result
				// type then decides the value; a cached blank, or any type not listed below, reads
				// as null.
				workbook.Refresh(cell);
				type = cell.CachedFormulaResultType;
			}
			switch (type)
			{
				case CellType.Numeric: return cell.NumericCellValue;
				case CellType.String: return cell.StringCellValue;
				case CellType.Boolean: return cell.BooleanCellValue;
				case CellType.Error: return ErrorOf(cell.ErrorCellValue);
				default: return null;
			}
		}

		internal static void Write(ICell cell, object value, WorkbookImpl workbook)
		{
			// A formula cell is made blank first, so the cell ends up holding the plain value
			// written next rather than keeping its formula.
			if (cell.CellType == CellType.Formula)
				cell.SetCellType(CellType.Blank);
			// null, DBNull and "" all blank the cell; the branches are tested in this order
			// because String, bool and DateTime are also IConvertible, so the number branch must
			// come after them; char is kept out of it, so 'A' is stored as the text "A" rather
			// than the number 65, and an int such as 5 becomes the double 5.0 using the invariant
			// culture.
			if (value == null || value is DBNull || (value is String && ((String)value).Length == 0))
				cell.SetBlank();
			else if (value is String)
				cell.SetCellValue((String)value);
			else if (value is bool)
				cell.SetCellValue((bool)value);
			else if (value is DateTime)
				cell.SetCellValue(workbook.DateTimeToNumber((DateTime)value));
			else if (value is ValueError)
				cell.SetCellErrorValue(CodeOf((ValueError)value));
			else if (value is IConvertible && !(value is char))
				cell.SetCellValue(Convert.ToDouble(value, System.Globalization.CultureInfo.InvariantCulture));
			else
				cell.SetCellValue(value.ToString());
		}

		/// <summary>
		/// Blank evaluation values, and any kind not listed here, give null, matching what Read
		/// gives for a blank cell.
		/// </summary>
		internal static object FromEval(ValueEval v)
		{
			if (v is NumberEval) return ((NumberEval)v).NumberValue;
			if (v is StringEval) return ((StringEval)v).StringValue;
			if (v is BoolEval) return ((BoolEval)v).BooleanValue;
			if (v is ErrorEval) return ErrorOf(((ErrorEval)v).ErrorCode);
			return null;
		}

		/// <summary>
		/// Only double becomes a number here: an int 5, a DateTime or any other type falls through
		/// to ToString and becomes the text "5" and so on.
		/// </summary>
		internal static ValueEval ToEval(object value)
		{
			if (value == null) return BlankEval.instance;
			if (value is double) return new NumberEval((double)value);
			if (value is bool) return BoolEval.ValueOf((bool)value);
			if (value is ValueError) return ErrorEval.ValueOf(CodeOf((ValueError)value));
			return new StringEval(value.ToString());
		}
	}

	/// <summary>
	/// Answers all of its collection interfaces with no members: Count is 0, any index throws, any
	/// name gives null, and enumerating yields nothing.
	/// </summary>
	internal sealed class EmptyCollection : IChartSheets, IHPageBreaks, IVPageBreaks, IHyperlinks, IComments, Shapes.IShapes
	{
		public int Count { get { return 0; } }
		public Shapes.IShape this[int index] { get { throw new ArgumentOutOfRangeException("index"); } }
		public Shapes.IShape this[String name] { get { return null; } }

		public IEnumerator GetEnumerator()
		{
			yield break;
		}
	}

	/// <summary>
	/// Holds exactly one window info: the index is ignored, so every index returns it, and each
	/// indexer casts it to the interface asked for, which throws if the held object does not
	/// implement that interface.
	/// </summary>
	internal sealed class WindowInfosImpl<T> : IWorkbookWindowInfos, IWorksheetWindowInfos
	{
		private readonly object info;

		internal WindowInfosImpl(object info)
		{
			this.info = info;
		}

		public int Count { get { return 1; } }
		IWorkbookWindowInfo IWorkbookWindowInfos.this[int index] { get { return (IWorkbookWindowInfo)info; } }
		IWorksheetWindowInfo IWorksheetWindowInfos.this[int index] { get { return (IWorksheetWindowInfo)info; } }

		public IEnumerator GetEnumerator()
		{
			yield return info;
		}
	}

	internal sealed class WorkbookWindowInfoImpl : IWorkbookWindowInfo
	{
		private readonly WorkbookImpl workbook;

		internal WorkbookWindowInfoImpl(WorkbookImpl workbook)
		{
			this.workbook = workbook;
		}

		public IWorksheet ActiveWorksheet
		{
			get { return workbook.ActiveWorksheet; }
			// Nothing is stored here: setting calls Select on the sheet given, and getting always
			// asks the workbook.
			set { value.Select(); }
		}

		/// <summary>
		/// These three flags live only on this object and start as true.
		/// </summary>
		public bool DisplayWorkbookTabs { get; set; } = true;
		public bool DisplayHorizontalScrollBar { get; set; } = true;
		public bool DisplayVerticalScrollBar { get; set; } = true;
	}
}
