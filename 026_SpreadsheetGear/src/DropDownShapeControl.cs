/// <summary>
/// A control tied to a shape that opens a list drop-down directly under itself. The drop-down is
/// built on demand by the override that returns it. That override also keeps it in dropDownContent,
/// which GetListBox then reads.
/// </summary>
internal class DropDownShapeControl : 캅 {
	private DropDownContent dropDownContent;
	internal DropDownShapeControl(ShapeHost host, SpreadsheetGear.Shapes.IShape shape) : base(host, shape.Sheet) {
		謮 = shape;
	}
	[global::System.Runtime.CompilerServices.SpecialName]
	internal 캅.ListDropDown.DropDownListBox GetListBox() {
		return dropDownContent.贼();
	}
	[global::System.Runtime.CompilerServices.SpecialName]
	protected override bool 跌() {
		return !((륩)谵()).鉟();
	}
	protected override global::System.Windows.Forms.ToolStripDropDown 軓() {
		// The assignment caches the new drop-down as it is returned, so GetListBox depends on this
		// having run first.
		return dropDownContent = new DropDownShapeControl.DropDownContent(this);
	}
	protected override void 迚() {
		// Left is the control's width minus the list box's value, and top is the control's height.
		// This places the drop-down's corner at the bottom edge, so it opens below the control.
		int left = Width - GetListBox().贼();
		int top = Height;
		鉟().Show((global::System.Windows.Forms.Control)this, new global::System.Drawing.Point(left, top), global::System.Windows.Forms.ToolStripDropDownDirection.BelowRight);
	}
	internal class DropDownContent : 캅.ListDropDown {
		internal DropDownContent(캅 owner) : base(owner) {
		}
		[global::System.Runtime.CompilerServices.SpecialName]
		private DropDownShapeControl GetOwner() {
			return (DropDownShapeControl)(object)蹃();
		}
	}
}
