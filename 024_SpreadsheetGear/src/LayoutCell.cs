/// <summary>
/// A cell text layout that also acts as a layout item: it stores row and column spans, reports its
/// bounds as its layout area, and renders through RenderBlock. Its nested list adapts
/// UIList&lt;LayoutCell&gt; to ILayoutItemList, so the items it creates and stores are LayoutCell
/// instances. Neither the cell nor the list has a grid source; both report null.
/// </summary>
internal class LayoutCell : CellTextLayout, ILayoutItem, ILayoutElement
{
	internal class LayoutCellList : UIElement.UIList<LayoutCell>, ILayoutItemList
	{
		[System.Runtime.CompilerServices.SpecialName]
		ILayoutItem ILayoutItemList.GetItem(int index)
		{
			return this[index];
		}

		[System.Runtime.CompilerServices.SpecialName]
		void ILayoutItemList.SetItem(int index, ILayoutItem item)
		{
			// A null item stores null, and any other item stores its LayoutCell, so the list never
			// holds another item type.
			this[index] = ((item != null) ? item.GetCell() : null);
		}

		[System.Runtime.CompilerServices.SpecialName]
		IGridSource.IGridSourceList ILayoutItemList.GetSources()
		{
			return null;
		}

		[System.Runtime.CompilerServices.SpecialName]
		LayoutCell.LayoutCellList ILayoutItemList.GetCellList()
		{
			return this;
		}

		[System.Runtime.CompilerServices.SpecialName]
		int ILayoutItemList.GetCount()
		{
			return base.Count;
		}

		/// <summary>
		/// Makes the base list's Add create LayoutCell instances.
		/// </summary>
		internal override UIElement CreateUIElement()
		{
			return new LayoutCell();
		}

		internal LayoutCell Add(ViewContext host)
		{
			return base.Add();
		}

		LayoutCell ILayoutItemList.Add(ViewContext host)
		{
			return this.Add(host);
		}

		void ILayoutItemList.RemoveRange(int index, int count)
		{
			RemoveRange(index, count);
		}

		void ILayoutItemList.Reset(int capacity)
		{
			Reset(capacity);
		}
	}

	/// <summary>
	/// Spans stay zero until the setters are called.
	/// </summary>
	private int rowSpan;

	private int columnSpan;

	[System.Runtime.CompilerServices.SpecialName]
	internal int GetRowSpan()
	{
		return rowSpan;
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal void SetRowSpan(int value)
	{
		rowSpan = value;
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal int GetColumnSpan()
	{
		return columnSpan;
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal void SetColumnSpan(int value)
	{
		columnSpan = value;
	}

	internal Rect GetLayoutBounds()
	{
		return this.GetBounds();
	}

	[System.Runtime.CompilerServices.SpecialName]
	internal override bool IsLayoutCell()
	{
		return true;
	}

	[System.Runtime.CompilerServices.SpecialName]
	int ILayoutItem.GetRow()
	{
		return this.Row();
	}

	[System.Runtime.CompilerServices.SpecialName]
	int ILayoutItem.GetRowSpan()
	{
		return this.GetRowSpan();
	}

	[System.Runtime.CompilerServices.SpecialName]
	int ILayoutItem.GetColumnSpan()
	{
		return this.GetColumnSpan();
	}

	[System.Runtime.CompilerServices.SpecialName]
	IGridSource ILayoutItem.GetSource()
	{
		return null;
	}

	[System.Runtime.CompilerServices.SpecialName]
	LayoutCell ILayoutItem.GetCell()
	{
		return this;
	}

	/// <summary>
	/// The layout area is the same rectangle as the cell's own bounds.
	/// </summary>
	Rect ILayoutItem.GetArea()
	{
		return this.GetLayoutBounds();
	}

	bool ILayoutItem.IsVisible(ViewContext host)
	{
		return this.IsVisible(host);
	}

	/// <summary>
	/// Rendering as a layout item always goes through the block path.
	/// </summary>
	void ILayoutItem.Render(RenderContext context, BlockDrawContext drawContext)
	{
		this.RenderBlock(context, drawContext);
	}
}
