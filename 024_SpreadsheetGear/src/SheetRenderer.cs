/*
 * Abstract base for a renderer that draws one sheet inside a WorkbookView, holding the owning
 * view, current binding, selection and drawing resources. Most accessors forward to the view, its
 * host or its context, giving subclasses one place to reach palette, metrics, input and commands.
 * Bind replaces binding and selection together after resetting input. Sheet and Workbook return
 * null until a binding exists. The virtual hooks do nothing by default, and the cell-coordinate
 * methods throw unless overridden.
 */
using System;
using System.Threading.Tasks;
using SpreadsheetGear;
using SpreadsheetGear.Controls;

internal abstract class SheetRenderer : IRenderer
{
	private WorkbookView view;

	private SheetBinding binding;

	private SheetSelection selection;

	private RendererResources resources;

	/// <summary>
	/// CreateResources is abstract and runs here, during base construction, before any derived
	/// constructor body has executed.
	/// </summary>
	protected SheetRenderer(WorkbookView owner)
	{
		view = owner;
		resources = CreateResources();
	}

	internal abstract IWorksheetWindowInfo WindowInfo();

	internal abstract bool IsEditable();

	internal abstract void Render(RenderSurface surface);

	internal abstract RendererResources CreateResources();

	internal abstract Task<RenderSnapshot> CaptureAsync(UiContext context);

	internal abstract Task<HitTestResult> HitTestAsync(UiContext context, HitTestRequest request);

	internal abstract Task RefreshAsync(UiContext context);

	internal abstract void Invalidate();

	internal abstract Task RenderAsync(UiContext context, RenderSurface surface, bool force);

	internal SheetSelection Selection()
	{
		return selection;
	}

	internal void SetSelection(SheetSelection value)
	{
		selection = value;
	}

	/// <summary>
	/// These selection accessors dereference selection without a check, so they need a prior Bind
	/// or SetSelection with a non-null value.
	/// </summary>
	internal int FirstRow()
	{
		return selection.FirstRow();
	}

	internal int FirstColumn()
	{
		return selection.FirstColumn();
	}

	internal int LastRow()
	{
		return selection.LastRow();
	}

	internal int LastColumn()
	{
		return selection.LastColumn();
	}

	internal int RowOffset()
	{
		return selection.RowOffset();
	}

	internal int ColumnOffset()
	{
		return selection.ColumnOffset();
	}

	internal CommandHost SheetIndex()
	{
		return this.Context().CommandHost();
	}

	/// <summary>
	/// True once Bind supplied a non-null binding; Sheet and Workbook depend on it to return null
	/// while unbound.
	/// </summary>
	internal bool HasRange()
	{
		return this.Binding() != null;
	}

	/// <summary>
	/// Reference comparison with the renderer the view currently treats as active.
	/// </summary>
	internal bool IsOwnerActive()
	{
		return this.View().ActiveRenderer() == this;
	}

	internal RenderPalette Palette()
	{
		return this.Host().Palette();
	}

	internal ViewLayout Layout()
	{
		return this.View().Layout();
	}

	internal InputTracker Input()
	{
		return this.Host().Input();
	}

	internal RendererResources Resources()
	{
		return resources;
	}

	internal RenderMetrics Metrics()
	{
		return this.Host().Metrics();
	}

	internal virtual string Caption()
	{
		return "";
	}

	internal virtual string ToolTip()
	{
		return "";
	}

	internal ISheet Sheet()
	{
		if (!this.HasRange())
		{
			return null;
		}
		return this.Binding().Sheet();
	}

	internal WorkbookView View()
	{
		return view;
	}

	internal WorkbookContext Context()
	{
		return this.View().Context();
	}

	internal IWorkbook Workbook()
	{
		if (!this.HasRange())
		{
			return null;
		}
		return this.Binding().Workbook();
	}

	internal RenderHost Host()
	{
		return this.View().Host();
	}

	/// <summary>
	/// Maps an index through the selection's first row and row offset; MapColumn does the same with
	/// the column values.
	/// </summary>
	internal int MapRow(int index)
	{
		return UiConstants.MapIndex(FirstRow(), index, RowOffset());
	}

	internal int MapColumn(int index)
	{
		return UiConstants.MapIndex(FirstColumn(), index, ColumnOffset());
	}

	internal virtual void OnActivated()
	{
	}

	internal CommandContext CreateCommandContext()
	{
		return this.Context().CreateCommandContext(this.Host().Owner(), this.WindowInfo());
	}

	internal void UpdateCommands()
	{
		this.Context().UpdateCommands();
	}

	internal void Redraw()
	{
		this.Host().Redraw();
	}

	/// <summary>
	/// Default reports no range and sets both flags to false.
	/// </summary>
	internal virtual IRange GetTargetRange(out bool first, out bool second)
	{
		first = (second = false);
		return null;
	}

	internal virtual IRange GetEdgeRange(SelectionRuns.Orientation orientation)
	{
		return null;
	}

	/// <summary>
	/// Input is reset before the swap so tracking state from the previous binding does not carry
	/// over to the new one.
	/// </summary>
	internal virtual void Bind(SheetBinding newBinding, SheetSelection newSelection)
	{
		this.Input().Reset();
		binding = newBinding;
		selection = newSelection;
	}

	internal SheetBinding Binding()
	{
		return binding;
	}

	internal void RaiseEvent(ViewEvent viewEvent)
	{
		this.View().RaiseEvent(viewEvent);
	}

	internal void RaiseEvent(ViewEvent viewEvent, ViewEventArgs args)
	{
		this.View().RaiseEvent(viewEvent, args);
	}

	internal virtual void OnEvent(ViewEventArgs args)
	{
	}

	internal virtual void OnChanged(ChangeKind kind, ChangeDetails details, ChangeOrigin origin)
	{
	}

	internal virtual void OnScroll()
	{
	}

	internal virtual void OnResize()
	{
	}

	internal virtual void OnGotFocus()
	{
	}

	internal virtual void OnLostFocus()
	{
	}

	internal virtual void UpdateRegion(int firstRow, int firstColumn, int lastRow, int lastColumn, bool first, bool second)
	{
	}

	internal virtual bool TryHitCell(int x, int y, out bool handled)
	{
		handled = false;
		return false;
	}

	internal virtual void OnDeactivated()
	{
	}

	/// <summary>
	/// These coordinate methods throw in the base class; only subclasses that override them support
	/// cell lookup and conversion.
	/// </summary>
	internal virtual IRange GetCell(int x, int y)
	{
		throw new InvalidOperationException("Operation is only valid on worksheets.");
	}

	internal virtual void ConvertToCell(double x, double y, out double resultX, out double resultY, RangeLocationFlags flags)
	{
		throw new InvalidOperationException("Operation is only valid on worksheets.");
	}

	internal virtual void ConvertFromCell(double x, double y, out double resultX, out double resultY, RangeLocationFlags flags)
	{
		throw new InvalidOperationException("Operation is only valid on worksheets.");
	}

	internal void Refresh()
	{
		this.Host().Refresh();
	}
}
