/*
 * Holds five 鯂 references and five flags as mutable state, read and written through getter and
 * setter pairs. Begin and Reset clear different groups of this state, so the choice between them
 * sets what survives: Begin keeps every flag except started, while Reset keeps only suspended.
 */
using System.Runtime.CompilerServices;
using 䴓;

internal class ItemState
{
	public ItemState()
	{
	}

	/// <summary>
	/// Sets current to A_0 and nulls the other four references; only the started flag is cleared,
	/// so active, complete, suspended and dirty keep their values.
	/// </summary>
	internal void Begin(鯂 A_0)
	{
		this.currentItem = A_0;
		this.pendingItem = null;
		this.firstItem = (this.secondItem = (this.lastItem = null));
		this.isStarted = false;
	}

	internal void ClearSuspended()
	{
		this.isSuspended = false;
	}

	/// <summary>
	/// Nulls all five references, current included, and sets active from A_0; suspended is left
	/// untouched and needs ClearSuspended.
	/// </summary>
	internal void Reset(bool A_0)
	{
		this.isActive = A_0;
		this.isDirty = false;
		this.isComplete = (this.isStarted = false);
		this.firstItem = (this.secondItem = (this.currentItem = (this.pendingItem = (this.lastItem = null))));
	}

	/// <summary>
	/// Each accessor below reads or writes exactly one field, with no checks or side effects.
	/// </summary>
	[SpecialName]
	internal bool GetIsActive()
	{
		return this.isActive;
	}

	[SpecialName]
	internal void SetIsActive(bool A_0)
	{
		this.isActive = A_0;
	}

	[SpecialName]
	internal bool GetIsStarted()
	{
		return this.isStarted;
	}

	[SpecialName]
	internal void SetIsStarted(bool A_0)
	{
		this.isStarted = A_0;
	}

	[SpecialName]
	internal bool GetIsComplete()
	{
		return this.isComplete;
	}

	[SpecialName]
	internal void SetIsComplete(bool A_0)
	{
		this.isComplete = A_0;
	}

	[SpecialName]
	internal bool GetIsSuspended()
	{
		return this.isSuspended;
	}

	[SpecialName]
	internal void SetIsSuspended(bool A_0)
	{
		this.isSuspended = A_0;
	}

	[SpecialName]
	internal bool GetIsDirty()
	{
		return this.isDirty;
	}

	[SpecialName]
	internal void SetIsDirty(bool A_0)
	{
		this.isDirty = A_0;
	}

	[SpecialName]
	internal 鯂 GetCurrentItem()
	{
		return this.currentItem;
	}

	[SpecialName]
	internal void SetCurrentItem(鯂 A_0)
	{
		this.currentItem = A_0;
	}

	[SpecialName]
	internal 鯂 GetPendingItem()
	{
		return this.pendingItem;
	}

	[SpecialName]
	internal void SetPendingItem(鯂 A_0)
	{
		this.pendingItem = A_0;
	}

	[SpecialName]
	internal 鯂 GetLastItem()
	{
		return this.lastItem;
	}

	[SpecialName]
	internal void SetLastItem(鯂 A_0)
	{
		this.lastItem = A_0;
	}

	[SpecialName]
	internal 鯂 GetFirstItem()
	{
		return this.firstItem;
	}

	[SpecialName]
	internal void SetFirstItem(鯂 A_0)
	{
		this.firstItem = A_0;
	}

	[SpecialName]
	internal 鯂 GetSecondItem()
	{
		return this.secondItem;
	}

	[SpecialName]
	internal void SetSecondItem(鯂 A_0)
	{
		this.secondItem = A_0;
	}

	/// <summary>
	/// A new instance matches the state after Reset(false), with suspended also false.
	/// </summary>
	private 鯂 firstItem;

	private 鯂 secondItem;

	private 鯂 currentItem;

	private 鯂 pendingItem;

	private 鯂 lastItem;

	private bool isActive;

	private bool isComplete;

	private bool isStarted;

	private bool isSuspended;

	private bool isDirty;
}
