/// <summary>
/// Supplies the worksheet grid's cell controller, cell selector and editors, each built with a
/// reference back to this factory; editor creation picks a class by visual editor type and returns
/// null for any type it does not build.
/// </summary>
internal class ControlFactory : WorksheetViewGridController
{
	internal ControlFactory(GridView gridView, GridWorksheet worksheet) : base(gridView, worksheet) { }

	internal override GridController GetCellGridController()
	{
		return new SpreadsheetFactory(base.gridView, this);
	}

	internal override GridCellSelector GetCellGridCellSelector()
	{
		return new WorkbookViewGridCellSelector(base.gridInfo, this);
	}

	internal override GridEditor GetGridEditor(VisualEditorType d)
	{
		switch (d)
		{
			case VisualEditorType.CellEditor:
				return new WorkbookViewCellGridEditor(base.editCoordinator, this);
			case VisualEditorType.DataValidationEditor:
				return new WorkbookViewDataValidationGridEditor(base.editCoordinator, this);
			case VisualEditorType.ConditionEditor:
				return new WorkbookViewConditionGridEditor(base.editCoordinator, this);
			// Comment and shape editors get null, the same as any unlisted type.
			case VisualEditorType.CommentEditor:
			case VisualEditorType.ShapeEditor:
				return null;
			default:
				return null;
		}
	}
}
