/*
 * Keeps an ordered list of panels for an owning SplPanel and can add them, find the first whose
 * exact runtime type matches, or dispose them all. Clear disposes every panel and then empties the
 * list, while DisposeAll disposes the panels but keeps the entries.
 */
using System;
using System.Collections.Generic;

internal class PanelCollection
{
	private readonly SplPanel owner;

	private readonly List<PanelBase> panels;

	internal PanelCollection(SplPanel owner)
	{
		this.owner = owner;
		this.panels = new List<PanelBase>();
	}

	internal int Count
	{
		get
		{
			return this.panels.Count;
		}
	}

	internal void Clear()
	{
		this.DisposePanels();
		this.panels.Clear();
	}

	internal void DisposeAll()
	{
		this.DisposePanels();
	}

	internal void DisposePanels()
	{
		for (int i = 0; i < this.Count; i++)
		{
			this.panels[i].Dispose();
		}
	}

	internal void Add(PanelBase panel)
	{
		this.panels.Add(panel);
	}

	internal PanelBase Find(Type type)
	{
		for (int i = 0; i < this.Count; i++)
		{
			PanelBase panel = this.panels[i];
			if (panel.GetType() == type)
			{
				return panel;
			}
		}
		return null;
	}
}
