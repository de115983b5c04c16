/// <summary>
/// Adapts a ToolStripMenuItem to the 㲣 interface, forwarding checked, enabled, visible, name and
/// tag calls to the base control and writing Checked or Enabled only when the value changes.
/// Setting Text removes every '&amp;' before assigning, so no character becomes a mnemonic, while
/// reading Text through 㲣 returns null.
/// </summary>
internal class CommandMenuItem : System.Windows.Forms.ToolStripMenuItem, 㲣 {
	object 㲣.颉()
	{
		return null;
	}

	void 㲣.颉(object A_0)
	{
	}

	private bool IsChecked()
	{
		return base.Checked;
	}

	private void SetChecked(bool A_0)
	{
		if (base.Checked != A_0)
		{
			base.Checked = A_0;
		}
	}

	bool 㲣.馐()
	{
		return IsChecked();
	}

	void 㲣.颉(bool A_0)
	{
		SetChecked(A_0);
	}

	bool 㲣.IsEnabled
	{
		get
		{
			return this.Enabled;
		}
	}

	void 㲣.馐(bool A_0)
	{
		if (this.Enabled != A_0)
		{
			this.Enabled = A_0;
		}
	}

	bool 㲣.骗()
	{
		return this.Visible;
	}

	void 㲣.骗(bool A_0)
	{
		this.Visible = A_0;
	}

	string 㲣.Name
	{
		get
		{
			return Name;
		}
		set
		{
			Name = value;
		}
	}

	object 㲣.鮞()
	{
		return Tag;
	}

	void 㲣.馐(object A_0)
	{
		Tag = A_0;
	}

	string 㲣.Text
	{
		get
		{
			return null;
		}
		set
		{
			string text = value.Replace("&", "");
			base.Text = text;
		}
	}

	void 㲣.颉(㲣[] A_0)
	{
		System.Windows.Forms.ToolStripItemCollection dropDownItems = base.DropDownItems;
		// Earlier children are removed before the array is handed to 힠.訧.
		dropDownItems.Clear();
		힠.訧(dropDownItems, A_0);
		SetChecked(힠.訧(A_0));
	}

	void 㲣.Dispose()
	{
	}
}
