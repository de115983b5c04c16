/*
 * Loads eight custom grid cursors once, in the static constructor, from .cur resources found next
 * to the WorkbookView type. They are kept as shared read-only fields, so every grid reuses the
 * same Cursor objects.
 */
using System;
using System.Windows.Forms;

internal class GridCursors
{
	internal static readonly Cursor AutoFillCursor;

	internal static readonly Cursor CrossHairCursor;

	internal static readonly Cursor DownArrowCursor;

	internal static readonly Cursor RightArrowCursor;

	internal static readonly Cursor ResizeColumnCursor;

	internal static readonly Cursor ResizeRowCursor;

	internal static readonly Cursor UnhideWECursor;

	internal static readonly Cursor UnhideNSCursor;

	static GridCursors()
	{
		// Cursor(Type, string) reads each file as a manifest resource in this type's assembly and
		// namespace, so renaming or moving a resource breaks loading on the first use of
		// GridCursors.
		Type type = typeof(SpreadsheetGear.Windows.Forms.WorkbookView);
		AutoFillCursor				= new Cursor(type, "Cursors.AutoFill.cur");
		CrossHairCursor				= new Cursor(type, "Cursors.CrossHair.cur");
		DownArrowCursor				= new Cursor(type, "Cursors.DownArrow.cur");
		RightArrowCursor			= new Cursor(type, "Cursors.RightArrow.cur");
		ResizeColumnCursor			= new Cursor(type, "Cursors.ResizeWE.cur");
		ResizeRowCursor				= new Cursor(type, "Cursors.ResizeNS.cur");
		UnhideWECursor				= new Cursor(type, "Cursors.UnhideWE.cur");
		UnhideNSCursor				= new Cursor(type, "Cursors.UnhideNS.cur");
	}
}
