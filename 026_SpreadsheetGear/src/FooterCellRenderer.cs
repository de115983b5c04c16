/// <summary>
/// Builds the footer grid's parts: content hosted on the shared operation context, plus a footer
/// cell selector and editor, each built from its own base context.
/// </summary>
internal class FooterCellRenderer : WorksheetViewGridControllerFactory
{
	internal FooterCellRenderer(GridView gridView) : base(gridView) { }

	internal override GridContent GetContent()
	{
		return new ContentHost(base.operationContext);
	}

	internal override GridCellSelector GetCellGridCellSelector()
	{
		return new FooterGridCellSelector(base.cellSelectorContext);
	}

	internal override GridEditor GetGridEditor()
	{
		return new FooterGridEditor(base.editorContext);
	}
}
