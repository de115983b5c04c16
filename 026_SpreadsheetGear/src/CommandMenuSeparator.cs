/// <summary>
/// Satisfies 㲣 as a separator with mostly inert members: visibility is the only writable state,
/// reads pass through Enabled, Visible, Name and Tag, the checked read is always false, and the
/// other setters do nothing.
/// </summary>
internal class CommandMenuSeparator : System.Windows.Forms.ToolStripSeparator, 㲣 {
	object 㲣.颉()
	{
		return null;
	}

	void 㲣.颉(object A_0)
	{
	}

	bool 㲣.馐()
	{
		return false;
	}

	void 㲣.颉(bool A_0)
	{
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
		}
	}

	object 㲣.鮞()
	{
		return Tag;
	}

	void 㲣.馐(object A_0)
	{
	}

	string 㲣.Text
	{
		get
		{
			return null;
		}
		set
		{
		}
	}

	void 㲣.颉(㲣[] A_0)
	{
	}

	void 㲣.Dispose()
	{
	}
}
