/*
 * Base control for pickers that show a layout of menu items and let the user mark one as selected
 * with the mouse or keyboard. Each item keeps its own hot and checked flags, and the picker finds
 * the hot or selected item by scanning the layout's item list. Mouse moves and arrow keys change
 * the hot item, while clicks, Space and Enter change the checked items through SelectWhere, which
 * raises SelectionChanged when the selected item changes. Drawing and sizing come from the layout,
 * using metrics from the drop-down when the picker is hosted in one.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

internal abstract class ItemPicker<TItem> : Control, ItemLayout<TItem>.IMetricsSource where TItem : MenuItemBase
{
	private PickerDropDown<TItem> dropDown;

	private ItemLayout<TItem> layout;

	/// <summary>
	/// Sentinel for no item. It lies below the lowest index IsValidIndex accepts, so it never
	/// matches a real item.
	/// </summary>
	internal const int NoIndex = -100;

	/// <summary>
	/// Starts off-screen so the first mouse move always updates the hot item.
	/// </summary>
	private Point lastMousePosition = new Point(-1, -1);

	private IContainer components;

	private ToolTip toolTip;

	private bool showBorder;

	private PickerMetrics metrics;

	internal abstract ItemLayout<TItem> CreateLayout();

	public ItemPicker()
	{
		// Called first so GetLayout works for every later call; the derived class builds its
		// layout inside this virtual call.
		layout = CreateLayout();
		components = new Container();
		toolTip = new ToolTip(components);
		showBorder = true;
		dropDown = null;
		base.AutoSize = true;
		base.DoubleBuffered = true;
		SetStyle(ControlStyles.AllPaintingInWmPaint, value: true);
		SetStyle(ControlStyles.UserPaint, value: true);
		SetStyle(ControlStyles.ResizeRedraw, value: true);
		SetStyle(ControlStyles.FixedHeight, value: true);
	}

	public event EventHandler SelectionChanged;

	internal void ClearHot()
	{
		SetHotIndex(NoIndex);
	}

	internal void ClearSelection()
	{
		SelectIndex(NoIndex);
	}

	internal bool HasSelection()
	{
		return GetSelectedItem() != null;
	}

	internal int GetSelectedIndex()
	{
		TItem item = GetSelectedItem();
		if (item == null)
		{
			return NoIndex;
		}
		return item.GetIndex();
	}

	internal TItem GetSelectedItem()
	{
		return GetLayout().GetSelectedItem();
	}

	internal bool IsInDropDown()
	{
		return GetDropDown() != null;
	}

	internal PickerDropDown<TItem> GetDropDown()
	{
		return dropDown;
	}

	internal void SetDropDown(PickerDropDown<TItem> value)
	{
		dropDown = value;
	}

	internal ItemLayout<TItem> GetLayout()
	{
		return layout;
	}

	internal bool GetShowBorder()
	{
		return showBorder && !IsInDropDown();
	}

	internal void SetShowBorder(bool value)
	{
		showBorder = value;
	}

	private List<TItem> GetItems()
	{
		return GetLayout().GetItems();
	}

	internal TItem ItemAt(int x, int y)
	{
		foreach (TItem item in GetItems())
		{
			if (item.HitTest(x, y))
			{
				return item;
			}
		}
		return default(TItem);
	}

	protected override void Dispose(bool disposing)
	{
		if (disposing)
		{
			if (components != null)
			{
				components.Dispose();
			}
			if (layout != null)
			{
				layout.Dispose();
			}
		}
		base.Dispose(disposing);
	}

	public override Size GetPreferredSize(Size proposedSize)
	{
		// Passes true so a change in metrics resets the layout before it measures.
		return layout.GetPreferredSize(GetMetrics(resetLayoutOnChange: true));
	}

	protected override void OnEnabledChanged(EventArgs e)
	{
		base.OnEnabledChanged(e);
		Invalidate();
	}

	protected override void OnGotFocus(EventArgs e)
	{
		base.OnGotFocus(e);
		if (!IsInDropDown())
		{
			Invalidate();
		}
	}

	protected override void OnLostFocus(EventArgs e)
	{
		base.OnLostFocus(e);
		if (!IsInDropDown())
		{
			ClearHot();
			Invalidate();
		}
	}

	protected override bool IsInputKey(Keys key)
	{
		// Modifiers are masked off, so Shift+Left still counts as an arrow. Left through Down are
		// the four consecutive arrow key codes, claimed here so they reach OnKeyDown rather than
		// moving focus.
		Keys keys = key & Keys.KeyCode;
		if (keys >= Keys.Left && keys <= Keys.Down)
		{
			return true;
		}
		return base.IsInputKey(key);
	}

	protected override void OnKeyDown(KeyEventArgs e)
	{
		base.OnKeyDown(e);
		HandleKeyDown(e);
	}

	internal void InvalidateDropDown()
	{
		if (IsInDropDown())
		{
			GetDropDown().Invalidate();
		}
	}

	internal void InvalidateAll()
	{
		Invalidate();
		InvalidateDropDown();
	}

	internal void ResetLayout()
	{
		GetLayout().Reset();
	}

	internal void HandleKeyDown(KeyEventArgs e)
	{
		Keys keyCode = e.KeyCode;
		if (base.Enabled)
		{
			e.Handled = true;
			switch (keyCode)
			{
			case Keys.Tab:
				// Tab moves the hot item forward as Right does.
				e.Handled = MoveHot(Keys.Right);
				break;
			case Keys.Left:
			case Keys.Up:
			case Keys.Right:
			case Keys.Down:
				e.Handled = MoveHot(keyCode);
				break;
			case Keys.Space:
			case Keys.Return:
				e.Handled = SelectHot();
				break;
			default:
				e.Handled = false;
				break;
			}
		}
		else
		{
			e.Handled = false;
		}
	}

	private bool MoveHot(Keys key)
	{
		bool vertical = key == Keys.Up || key == Keys.Down;
		bool forward = key == Keys.Right || key == Keys.Down;
		int index = GetHotIndex();
		// Example: with nothing hot and item 2 selected, Down asks the layout for the next index
		// below 2. With neither index valid, item 0 becomes hot.
		if (!IsValidIndex(index))
		{
			index = GetSelectedIndex();
		}
		index = ((!IsValidIndex(index)) ? 0 : GetLayout().GetNextIndex(index, vertical, forward));
		SetHotIndex(index);
		// Always reports the key as handled, even when there are no items.
		return true;
	}

	protected override void OnMouseDown(MouseEventArgs e)
	{
		base.OnMouseDown(e);
		if (base.Enabled)
		{
			if (!IsInDropDown())
			{
				Focus();
			}
			SelectAt(e.X, e.Y);
		}
	}

	protected override void OnMouseLeave(EventArgs e)
	{
		base.OnMouseLeave(e);
		ClearHot();
	}

	protected override void OnMouseMove(MouseEventArgs e)
	{
		base.OnMouseMove(e);
		if (base.Enabled)
		{
			Point location = e.Location;
			// Skips move events at an unchanged point so hot state and tooltip are not recomputed.
			if (location != lastMousePosition)
			{
				UpdateHotFromPoint(location.X, location.Y);
				lastMousePosition = location;
			}
		}
	}

	protected override void OnPaint(PaintEventArgs e)
	{
		bool enabled = base.Enabled;
		Graphics graphics = e.Graphics;
		Rectangle clientRectangle = ClientRectangle;
		using (SolidBrush brush = new SolidBrush(ProfessionalColors.ToolStripDropDownBackground))
		{
			graphics.FillRectangle(brush, clientRectangle);
		}
		GetLayout().Paint(graphics, GetMetrics(), enabled);
		if (GetShowBorder())
		{
			Rectangle rect = clientRectangle;
			// DrawRectangle covers one extra pixel to the right and below, so shrinking keeps the
			// border inside the client area.
			rect.Width--;
			rect.Height--;
			graphics.DrawRectangle(SystemPens.ControlDark, rect);
		}
		if (enabled && !IsInDropDown() && base.Focused)
		{
			Rectangle rect2 = clientRectangle;
			rect2.Inflate(-1, -1);
			ControlPaint.DrawFocusRectangle(graphics, rect2);
		}
	}

	/// <summary>
	/// Left empty because OnPaint fills the whole client area itself.
	/// </summary>
	protected override void OnPaintBackground(PaintEventArgs pe)
	{
	}

	protected virtual void OnSelectionChanged(EventArgs e)
	{
		if (SelectionChanged != null)
		{
			SelectionChanged(this, e);
		}
	}

	private void RaiseSelectionChanged()
	{
		OnSelectionChanged(EventArgs.Empty);
	}

	private void UpdateHotFromPoint(int x, int y)
	{
		TItem previous = GetHotItem();
		foreach (TItem current in GetItems())
		{
			bool hot = current.HitTest(x, y);
			SetItemHot(current, hot);
		}
		// Hovering shows the hot item's tooltip; keyboard moves through SetHotIndex remove it.
		UpdateToolTip(previous, showToolTip: true);
	}

	private void SetHotIndex(int index)
	{
		TItem previous = GetHotItem();
		foreach (TItem current in GetItems())
		{
			bool hot = current.GetIndex() == index;
			SetItemHot(current, hot);
		}
		UpdateToolTip(previous, showToolTip: false);
	}

	private void SetItemHot(TItem item, bool hot)
	{
		if (hot != item.IsHot())
		{
			item.SetHot(hot);
			InvalidateItem(item);
		}
	}

	private void UpdateToolTip(TItem previous, bool showToolTip)
	{
		TItem hotItem = GetHotItem();
		if (showToolTip && hotItem != null && !string.IsNullOrEmpty(hotItem.GetToolTipText()))
		{
			toolTip.SetToolTip(this, hotItem.GetToolTipText());
		}
		else
		{
			toolTip.RemoveAll();
		}
		// Forces the invalidated item areas to repaint at once.
		Update();
	}

	private int GetHotIndex()
	{
		TItem hotItem = GetHotItem();
		if (hotItem == null)
		{
			return NoIndex;
		}
		return hotItem.GetIndex();
	}

	private TItem GetHotItem()
	{
		foreach (TItem item in GetItems())
		{
			if (item.IsHot())
			{
				return item;
			}
		}
		return default(TItem);
	}

	private void SelectAt(int x, int y)
	{
		if (ItemAt(x, y) != null)
		{
			TItem hitItem = default(TItem);
			foreach (TItem item in GetItems())
			{
				if (item.HitTest(x, y))
				{
					// A non-selectable hit item falls back to the current selection, so clicking
					// it leaves the selection unchanged.
					hitItem = (item.IsSelectable() ? item : GetSelectedItem());
					break;
				}
			}
			// Checks only the hit item and unchecks every other one.
			SelectWhere(candidate => ReferenceEquals(candidate, hitItem));
		}
	}

	private bool SelectIndex(int index)
	{
		TItem indexItem = default(TItem);
		foreach (TItem item in GetItems())
		{
			if (item.GetIndex() == index)
			{
				// For NoIndex nothing matches, indexItem stays null and every item is unchecked;
				// this is how ClearSelection works.
				indexItem = (item.IsSelectable() ? item : GetSelectedItem());
				break;
			}
		}
		return SelectWhere(candidate => ReferenceEquals(candidate, indexItem));
	}

	private bool SelectHot()
	{
		int index = GetHotIndex();
		if (IsValidIndex(index))
		{
			return SelectIndex(index);
		}
		return false;
	}

	internal bool SelectWhere(Predicate<TItem> match)
	{
		TItem previous = GetSelectedItem();
		foreach (TItem item in GetLayout().GetItems())
		{
			bool selected = match(item);
			// Only items whose checked state changes are touched and repainted. Several items can
			// end up checked if the predicate matches more than one.
			if (selected != item.IsChecked())
			{
				item.SetChecked(selected);
				InvalidateItem(item);
			}
		}
		return NotifyIfSelectionChanged(previous);
	}

	private bool NotifyIfSelectionChanged(TItem previous)
	{
		// Compares the selected item by reference. On a change, the hot item is cleared and
		// listeners are notified before the repaint.
		if (!ReferenceEquals(previous, GetSelectedItem()))
		{
			ClearHot();
			RaiseSelectionChanged();
			Update();
			return true;
		}
		return false;
	}

	private int GetFirstIndex()
	{
		if (GetItemCount() > 0)
		{
			return 0;
		}
		return -1;
	}

	private int GetLastIndex()
	{
		return GetItemCount() - 1;
	}

	private bool IsValidIndex(int index)
	{
		// Valid indices run from 0 to count minus one; with 5 items, 0 to 4 pass and NoIndex
		// fails.
		if (index >= GetFirstIndex())
		{
			return index <= GetLastIndex();
		}
		return false;
	}

	private int GetItemCount()
	{
		return GetItems().Count;
	}

	private void InvalidateItem(TItem item)
	{
		Rectangle rect = item.GetBounds();
		// Repaints a 2-pixel margin around the item bounds as well.
		rect.Inflate(2, 2);
		Invalidate(rect);
	}

	internal PickerMetrics GetMetrics()
	{
		return GetMetrics(resetLayoutOnChange: false);
	}

	internal PickerMetrics GetMetrics(bool resetLayoutOnChange)
	{
		PickerMetrics previous = metrics;
		Control owner;
		if (IsInDropDown())
		{
			owner = dropDown;
		}
		else
		{
			owner = this;
		}
		// FromControl updates the cached field by ref. When a reset is requested and the returned
		// object differs from the one cached before, the layout is reset before it is used with
		// the new metrics.
		PickerMetrics result = PickerMetrics.FromControl(owner, ref metrics);
		if (resetLayoutOnChange && !object.ReferenceEquals(previous, result))
		{
			GetLayout().Reset();
		}
		return result;
	}

	PickerMetrics ItemLayout<TItem>.IMetricsSource.GetMetrics()
	{
		return GetMetrics();
	}
}
