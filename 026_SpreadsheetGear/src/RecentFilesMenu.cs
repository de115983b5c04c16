/*
 * Keeps a list of file paths, most recent first, trims it to a maximum count and mirrors it as
 * numbered items in a menu's drop-down. Changes only mark the menu stale. UpdateMenu rebuilds the
 * entries when the menu is stale and then sets every entry's enabled state. Each entry carries its
 * path in Tag and fires the click handler given to the constructor.
 */
using System;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Collections.Specialized;

internal class RecentFilesMenu
{
	private EventHandler _menuClickHandler;
	private ToolStripMenuItem _menuItem;
	private List<ToolStripItem> _menuItemList;
	private StringCollection _items;
	private int _maximumItems;
	private bool _needUpdate;

	internal RecentFilesMenu(EventHandler menuClickHandler, ToolStripMenuItem menuItem)
	{
		this._menuClickHandler = menuClickHandler;
		this._menuItem = menuItem;
		this._maximumItems = 8;
		this._menuItemList = new List<ToolStripItem>(this._maximumItems);
	}

	internal void Init(StringCollection items, int maximumItems)
	{
		this._items = items;
		this._maximumItems = maximumItems;
		this.OnItemsChanged();
	}

	internal StringCollection items
	{
		get
		{
			return this._items;
		}
	}

	internal int count
	{
		get
		{
			if (!this.exists)
				return 0;
			return this.items.Count;
		}
	}

	internal bool exists
	{
		get
		{
			return this.items != null;
		}
	}

	internal int maximumItems
	{
		get
		{
			return this._maximumItems;
		}
		set
		{
			if (this._maximumItems != value)
			{
				this._maximumItems = value;
				this.OnItemsChanged();
			}
		}
	}

	internal void Set(string text)
	{
		if (!this.exists)
			this._items = new StringCollection();
		// Removing the path first means a path that is already listed moves to the top instead of
		// appearing twice.
		this.items.Remove(text);
		this.items.Insert(0, text);
		this.OnItemsChanged();
	}

	internal void Remove(string text)
	{
		if (this.exists)
		{
			this.items.Remove(text);
			this.OnItemsChanged();
		}
	}

	internal void UpdateMenu(bool enabled)
	{
		if (this._needUpdate)
		{
			for (int i = 0; i < this._menuItemList.Count; i++)
			{
				ToolStripItem item = this._menuItemList[i];
				this._menuItem.DropDownItems.Remove(item);
			}

			this._menuItemList.Clear();
			if (this.count > 0)
				this.Add(new ToolStripSeparator());

			for (int i = 0; i < this.count; i++)
			{
				ToolStripMenuItem menuItem = new ToolStripMenuItem();
				string tag = this.items[i];
				menuItem.Tag = tag;
				// The & makes the number an access key, so the second path shows as &2 followed by
				// the path.
				menuItem.Text = "&" + (i+1).ToString() + " " + tag;
				menuItem.Click += this._menuClickHandler;
				this.Add(menuItem);
			}

			this._needUpdate = false;
		}

		for (int i = 0; i < this._menuItemList.Count; i++)
			this._menuItemList[i].Enabled = enabled;
	}

	private void Add(ToolStripItem item)
	{
		this._menuItemList.Add(item);
		// Inserts before the last two drop-down items, and because the count grows each time,
		// later items follow earlier ones. With four items, the separator goes to index 2 and the
		// first file to index 3.
		int index = this._menuItem.DropDownItems.Count - 2;
		this._menuItem.DropDownItems.Insert(index, item);
	}

	private void OnItemsChanged()
	{
		this._needUpdate = true;
		// Trims from the end, dropping the oldest paths first; a null collection counts as zero
		// and is left alone.
		while (this.count > this.maximumItems)
			this.items.RemoveAt(this.count - 1);
	}
}
