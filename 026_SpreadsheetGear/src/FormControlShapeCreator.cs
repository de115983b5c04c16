/*
 * Overrides two hooks of its base so that each builds its result through a FormControlShape
 * factory, passing values read from the base along with the given shape.
 */
using SpreadsheetGear;
using SpreadsheetGear.Shapes;

internal class FormControlShapeCreator : 櫞
{
	internal FormControlShapeCreator(繣 A_0)
	  : base(A_0)
	{
	}

	internal override 簍 噶(
	  茾.訧 A_0,
	  IShape A_1)
	{
		return FormControlShape.謮(base.鶬().ꋏ(), A_0, A_1, base.__n8f1e9584e2039298964dd8c0());
	}

	internal override 簍 坽(
	  茾.訧 A_0,
	  IShape A_1)
	{
		return FormControlShape.訧(base.鶬().ꋏ(), A_0, A_1, base.__n8f1e9584e2039298964dd8c0());
	}
}
