/*
 * Holds the press, move and release logic shared by resize drags. 礜 hit-tests for an Anchor, but
 * only when resizing is allowed. A press either runs the double-click action or sets isResizing
 * and computes the first bounds. Moves recompute those bounds, and release clears the flag and
 * commits through 躯. Subclasses supply the bounds math (趨), the commit (躯) and the hit test (辶),
 * and they read Anchor and startPosition. Bounds reach the view only through SetBounds, with 酘 and
 * 鉟 passed alongside.
 */
using System;
using System.Threading.Tasks;

internal abstract class 撴 : 憟
{
  protected 옅 Anchor;
  protected 扞 PrimaryBounds;
  protected 扞 SecondaryBounds;
  /// <summary>
  /// Fixed at construction, it selects which protection permission CanResize checks.
  /// </summary>
  private readonly bool isColumnResize;
  private bool useAlternateCursor;
  private int startPosition;
  private bool isResizing;
  internal int 酘;
  internal int 鉟;

  internal abstract void 趨();

  internal abstract Task<bool> 躯(虷 A_0, bool A_1);

  internal abstract Task<옅> 辶(虷 A_0, 鼟 A_1);

  internal 撴(棐 A_0, 繣 A_1, bool A_2)
    : base(A_0, A_1)
  {
    this.isColumnResize = A_2;
  }

  [System.Runtime.CompilerServices.SpecialName]
  internal bool 轊() => this.isResizing;

  [System.Runtime.CompilerServices.SpecialName]
  internal void 謮(bool A_0) => this.isResizing = A_0;

  [System.Runtime.CompilerServices.SpecialName]
  internal bool 蹃() => this.useAlternateCursor;

  [System.Runtime.CompilerServices.SpecialName]
  internal void 訧(bool A_0) => this.useAlternateCursor = A_0;

  [System.Runtime.CompilerServices.SpecialName]
  internal int 贼() => this.startPosition;

  [System.Runtime.CompilerServices.SpecialName]
  internal void 訧(int A_0) => this.startPosition = A_0;

  internal override async Task<bool> 礜(虷 A_0, 鼟 A_1)
  {
    // Anchor is cleared on refusal, so no anchor from an earlier hit remains.
    if (!this.CanResize())
    {
      this.Anchor = null;
      return false;
    }
    this.Anchor = await 蝾.謮<옅>(A_0, this.辶(A_0, A_1));
    return this.Anchor != null;
  }

  internal override async Task<坙> 稣(虷 A_0, 鼟 A_1)
  {
    坙 A_2 = await 蝾.謮<坙>(A_0, base.稣(A_0, A_1));
    // The flag is reset on every press, so a resize continues only if this press sets it again
    // below.
    this.謮(false);
    if (((坙) this).遑() && this.CanResize())
    {
      // A value of 2 from A_1.酘() calls 躯 with true and returns without entering the resizing
      // state.
      if (A_1.酘() == 2)
      {
        await 蝾.謮<bool>(A_0, this.躯(A_0, true));
        return A_2;
      }
      this.謮(true);
      this.趨();
      this.ApplyCurrentBounds();
    }
    // When no resize started, the result comes from 谵().긜() instead of from the base.
    return this.轊() ? A_2 : ((憟) this).谵().긜();
  }

  internal override System.Threading.Tasks.Task 艛(虷 A_0, 鼟 A_1)
  {
    if (this.轊())
    {
      扞 jyl = this.PrimaryBounds;
      扞 jym = this.SecondaryBounds;
      this.趨();
      // Bounds are pushed again only if 扞.訧 reports true for either pair. The old pair is applied
      // first, then the new one.
      if (扞.訧(jyl, this.PrimaryBounds) || 扞.訧(jym, this.SecondaryBounds))
      {
        this.ApplyBounds(jyl, jym);
        this.ApplyCurrentBounds();
      }
    }
    return 蝾.iry;
  }

  internal override bool 荢(鼟 A_0) => !this.轊() || ((坙) this).轊().IsInteracting();

  internal override async Task<坙> 笪(虷 A_0, 鼟 A_1)
  {
    坙 A_2 = await 蝾.謮<坙>(A_0, base.笪(A_0, A_1));
    if (this.轊())
    {
      this.謮(false);
      // isResizing is already false here, so ApplyCurrentBounds clears the bounds instead of
      // setting them.
      this.ApplyCurrentBounds();
      A_1.訧(true);
      // The commit runs only if CanResize still holds at release.
      if (this.CanResize())
        await 蝾.謮<bool>(A_0, this.躯(A_0, false));
    }
    return A_2;
  }

  internal override System.Threading.Tasks.Task 簱(虷 A_0, bool A_1)
  {
    // A_1 false ends any resize, and the bounds are cleared either way.
    if (!A_1)
      this.謮(false);
    this.ClearBounds();
    return 蝾.iry;
  }

  [System.Runtime.CompilerServices.SpecialName]
  private bool CanResize()
  {
    // Resizing is refused when 酘().bpn() is true. Otherwise a protected sheet allows it only with
    // the matching row or column formatting permission.
    if (!((坙) this).酘().bpn())
    {
      if (((憟) this).贼().ProtectContents)
        return !this.isColumnResize ? ((憟) this).贼().Protection.AllowFormattingRows : ((憟) this).贼().Protection.AllowFormattingColumns;
      return true;
    }
    return false;
  }

  private void ApplyBounds(扞 A_0, 扞 A_1)
  {
    if (this.轊())
      this.SetBounds(A_0, A_1);
    else
      this.ClearBounds();
  }

  private void ApplyCurrentBounds() => this.ApplyBounds(this.PrimaryBounds, this.SecondaryBounds);

  private void ClearBounds() => this.SetBounds(扞.grd, 扞.grd);

  private void SetBounds(扞 A_0, 扞 A_1)
  {
    // The base is notified through 訧(긜.謮, 넱.镴) only when the bounds update returns true.
    if (((憟) this).谵().송().訧(A_0, A_1, this.酘, this.鉟))
      base.訧(긜.謮, 넱.镴);
  }
}
