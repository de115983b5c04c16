/*
 * Items are created by RebuildItems from the constructor, and their combined size is computed
 * lazily by CalculateSize and cached until ResetSize or a rebuild. Paint ensures the size first,
 * because derived layouts assign each item's bounds in CalculateSize, and then draws every item
 * with one renderer. Release drops the items and the metrics source, after which the size is no
 * longer computed.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Security.Permissions;

/// <summary>
/// Base class that holds and lays out the items of type MenuItemBase
/// shown in a drop-down region.
/// </summary>
internal abstract class ItemLayout<TItem> where TItem : MenuItemBase
{
 internal interface IMetricsSource
 {
  숱 GetMetrics();
 }
 private IMetricsSource metricsSource;
 private List<TItem> items;
 private Size size;
 internal ItemLayout(IMetricsSource source)
 {
  this.metricsSource = source;
  // CreateItems is called from this base constructor, so a derived CreateItems runs before the
  // derived constructor body and cannot rely on state that body sets.
  this.RebuildItems();
 }
 internal bool HasItems()
 {
  return (this.items != null);
 }
 /// <summary>
 /// A layout counts as released once Release has cleared the metrics source.
 /// </summary>
 internal bool IsReleased()
 {
  return (this.metricsSource == null);
 }
 internal int GetCount()
 {
  return this.GetItems().Count;
 }
 internal List<TItem> GetItems()
 {
  return this.items;
 }
 internal IMetricsSource GetMetricsSource()
 {
  return this.metricsSource;
 }
 internal abstract List<TItem> CreateItems();
 internal virtual void Release()
 {
  this.ClearItems();
  this.metricsSource = null;
 }
 internal void ResetSize()
 {
  this.size = Size.Empty;
 }
 private void EnsureSize(숱 metrics)
 {
  if ( this.IsReleased() )
   return;
  
  // Size.Empty marks the size as not yet computed, so a layout whose CalculateSize returns an
  // empty size is recomputed on every call.
  if ( this.size.IsEmpty )
   this.size = this.CalculateSize(metrics);
 }
 internal virtual 嘊 CreateRenderer(Graphics graphics, 숱 metrics)
 {
  return null;
 }
 internal Size GetSize(숱 metrics)
 {
  this.EnsureSize(metrics);
  return this.size;
 }
 internal void Paint(Graphics graphics, 숱 metrics, bool active)
 {
  this.EnsureSize(metrics);
  this.PaintItems(graphics, metrics, active);
 }
 internal virtual void PaintItems(Graphics graphics, 숱 metrics, bool active)
 {
  if ( this.HasItems() )
  {
   // One renderer serves all items and is disposed in finally; it may be null, and the items must
   // handle that.
   嘊 fmt = this.CreateRenderer(graphics, metrics);
   try
   {
    foreach ( TItem item in this.GetItems() )
     item.Paint(fmt, graphics, metrics, active);
    return;
   }
   finally
   {
    if ( fmt != null )
     fmt.Dispose();
   }
  }
 }
 internal abstract int GetAdjacentIndex(int index, bool horizontal, bool forward);
 internal abstract Size CalculateSize(숱 metrics);
 /// <summary>
 /// Hook for derived classes to clear references.
 /// </summary>
 protected virtual void ClearItems()
 {
  if ( this.HasItems() )
  {
   foreach ( MenuItemBase item in this.GetItems() )
    item.Release();
   // Items are released before the list is dropped, which leaves HasItems false.
   this.items = null;
  }
 }
 protected void RebuildItems()
 {
  this.ClearItems();
  this.items = this.CreateItems();
  this.ResetSize();
 }
 internal TItem GetSelectedItem()
 {
  if ( this.HasItems() )
  {
   // Returns the first item flagged selected, or null when no item is selected or the items have
   // been cleared.
   foreach ( TItem item in this.GetItems() )        
   {
    if ( item.IsSelected() )
     return item;
   }
  }
  return null;
 }
 internal 숱 GetMetrics()
 {
  return this.GetMetricsSource().GetMetrics();
 }
}
