/// <summary>
/// Content renderer for cell data at a fixed 9-point size with no selection. Formatters are made
/// only for non-empty cells, and HasContent asks the cache's cell reader, releasing it even when
/// the check throws.
/// </summary>
internal class DataRenderer : ContentRenderer
{
    internal DataRenderer(RenderHost renderHost) : base(renderHost)
    {
    }

    override internal double FontSize
    {
        get { return 9d; }
    }

    override internal bool CanSelect
    {
        get { return false; }
    }

    override internal CellFormatter CreateFormatter(bool isEmpty)
    {
        if (!isEmpty)
            return new DataCellFormatter(base.Host);
        return null;
    }

    override internal bool HasContent(RenderRegion.Entry entry, InvalidateCache cache, int row, int column)
    {
        CellReader reader = cache.AcquireCellReader();
        try
        {
            reader.SetSheet(entry.Sheet);
            return reader.HasValue(row, column);
        }
        finally
        {
            reader.Release();
        }
    }
}
