/*
 * Keeps one WinForms ToolTip per ToolTipKind, created on its first Show and reused after that, and
 * shows or hides it against the workbook view. Release hides and disposes each tooltip and then
 * drops both the dictionary and the view reference.
 */
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using SpreadsheetGear.Windows.Forms;

internal partial class WorkbookToolTipManager : IToolTipManager
{
	private Dictionary<ToolTipKind, ToolTip> toolTips;

	internal WorkbookToolTipManager(WorkbookView view)
	{
		this.workbookView = view;
	}

	void IToolTipManager.Release()
	{
		if (this.HasToolTips())
		{
			foreach (ToolTipKind key in this.toolTips.Keys)
			{
				ToolTip toolTip = this.GetToolTip(key);
				if (toolTip != null)
				{
					toolTip.Hide(this.GetWorkbookView());
					toolTip.Dispose();
				}
			}
			this.toolTips = null;
		}
		this.workbookView = null;
	}

	void IToolTipManager.Hide(ToolTipKind key)
	{
		this.HideToolTip(key);
	}

	void IToolTipManager.HideAll()
	{
		if (!this.HasToolTips())
		{
			return;
		}
		foreach (ToolTipKind key in this.toolTips.Keys)
		{
			try
			{
				// Errors are swallowed per key, so one failing tooltip does not stop the others
				// from hiding.
				this.HideToolTip(key);
			}
			catch
			{
			}
		}
	}

	void IToolTipManager.HideAllIfInactive()
	{
		// ContainsFocus is also true when a child control of the view has focus, and in that case
		// nothing is hidden.
		if (this.HasToolTips() && !this.GetWorkbookView().ContainsFocus)
		{
			foreach (ToolTipKind key in this.toolTips.Keys)
			{
				this.HideToolTip(key);
			}
		}
	}

	void IToolTipManager.Show(ToolTipKind key, ToolTipIconStyle icon, string title, string text, int x, int y, int duration, bool useFading)
	{
		ToolTip toolTip = this.GetToolTip(key);
		if (toolTip == null)
		{
			toolTip = new ToolTip();
			if (this.toolTips == null)
			{
				this.toolTips = new Dictionary<ToolTipKind, ToolTip>();
			}
			this.toolTips.Add(key, toolTip);
		}
		// Style and title are reapplied on every call, so a reused tooltip takes the latest
		// settings.
		toolTip.UseFading = useFading;
		toolTip.ToolTipIcon = icon;
		toolTip.ToolTipTitle = title;
		toolTip.Show(text, this.GetWorkbookView(), x, y, duration);
	}

	[SpecialName]
	private bool HasToolTips()
	{
		// A null dictionary and an empty one both count as having no tooltips.
		if (this.toolTips != null)
		{
			return this.toolTips.Count > 0;
		}
		return false;
	}

	[SpecialName]
	private WorkbookView GetWorkbookView()
	{
		return this.workbookView;
	}

	private ToolTip GetToolTip(ToolTipKind key)
	{
		ToolTip value;
		if (this.toolTips != null)
		{
			this.toolTips.TryGetValue(key, out value);
		}
		else
		{
			value = null;
		}
		return value;
	}

	private void HideToolTip(ToolTipKind key)
	{
		ToolTip toolTip = this.GetToolTip(key);
		if (toolTip != null)
		{
			toolTip.Hide(this.GetWorkbookView());
		}
	}
}
