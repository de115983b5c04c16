/*
 * Describes one sort: its orientation, header flag, ordered keys, and the rectangle and A1
 * reference of the sorted range. SortManager keeps at most five of these, in the order they were
 * first added. When a sixth arrives, the oldest one is disposed and removed. Lookups by A1
 * reference search from newest to oldest. The event arguments carry a range reference and a set of
 * changed-property flags.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using SpreadsheetGear;

/// <summary>
/// Private class used to specify how to sort the range.
/// </summary>
/// <preliminary/>
class SortRange
{
  //------------------------------------------------------------------
  internal SortRange()
  {
    this.orientation = SortOrientation.Rows;
    this.sortKeys = new List<SortKey>();
    this.header = false;
    // Stays the default value until InitSortRange records the range.
    this.sortRangeRect = default(CellIndex);
    this.sortRangeRefersTo = null;
  }

  //------------------------------------------------------------------
  internal static SortRange Create(IRange range, SortOrientation orientation, 
    bool header, SortKey first)
  {
    // InitSortRange fills in the rectangle and reference, and the given key becomes the only sort
    // key.
    SortRange sr = new SortRange();
    sr.InitSortRange(range);
    sr.orientation = orientation;
    sr.header = header;
    sr.sortKeys.Add(first);
    return sr;
  }

  //------------------------------------------------------------------
  internal bool Header { get { return header; } set { header = value; } }

  //------------------------------------------------------------------
  /// <summary>
  /// Return the List of <see cref="SortKey"/> instances that are used to
  /// sort the range.  This list is used internally by the sort functions.
  /// </summary>
  internal List<SortKey> SortKeys { get { return sortKeys; } }

  //------------------------------------------------------------------
  /// <summary>
  /// Return <see cref="SortOrientation.Rows"/> or <see cref="SortOrientation.Columns"/>.
  /// </summary>
  internal SortOrientation Orientation { get { return orientation; } set { orientation = value; } }

  //------------------------------------------------------------------
  /// <summary>
  /// Used internally by the SpreadsheetGear engine.
  /// </summary>
  internal CellIndex SortRangeRect { get { return sortRangeRect; } }
  /// <summary>
  /// Used internally by the SpreadsheetGear engine.
  /// </summary>
  internal string SortRangeRefersTo { get { return sortRangeRefersTo; } }

  //------------------------------------------------------------------
  /// <summary>
  /// Used internally by the SpreadsheetGear engine.
  /// </summary>
  internal object DataRange { get { return dataRange; } set { dataRange = value; } }

  //------------------------------------------------------------------
  /// <summary>
  /// Append a <see cref="SortKey"/> instance to this SortRange's
  /// <see cref="SortKeys"/> list.
  /// </summary>
  internal SortKey Append()
  {
    // RequestKey runs before the add, so the new key never collides with itself. It receives the
    // smallest non-negative Key not yet used; for example, existing keys 0, 1 and 3 give 2.
    SortKey sortKey = CreateDefaultSortKey();
    sortKey.Key = RequestKey();
    sortKeys.Add(sortKey);
    return sortKey;
  }

  //------------------------------------------------------------------
  internal List<SortKey> Clone()
  {
    // Builds new SortKey objects with the same Key, Order and DataOption. Changing the returned
    // keys leaves this range's keys untouched, and orientation and header are not copied.
    List<SortKey> newSortKeys = new List<SortKey>(sortKeys.Count);
    for (int i = 0; i < sortKeys.Count; i++)
    {
      SortKey sortKey = sortKeys[i];
      SortKey newSortKey = new SortKey(sortKey.Key, sortKey.Order, sortKey.DataOption);
      newSortKeys.Add(newSortKey);
    }
    return newSortKeys;
  }

  //------------------------------------------------------------------
  /// <summary>
  /// Create a new <see cref="SortKey"/> instance that can later be
  /// passed to the <see cref="SortKeys"/> <c>Add</c> method.
  /// </summary>
  internal SortKey CreateDefaultSortKey()
  {
    // Key 0, ascending, normal data. Insert uses this directly, so unlike Append it can produce a
    // Key that is already in use.
    return new SortKey(0, SortOrder.Ascending, SortDataOption.Normal);
  }

  //------------------------------------------------------------------
  internal void Dispose()
  {
    // After this call SortKeys is null, so Append, Insert and Clone throw NullReferenceException.
    // SortManager calls this when it evicts a range.
    this.sortKeys.Clear();
    this.sortKeys.TrimExcess();
    this.sortKeys = null;
    this.dataRange = null;
    this.sortRangeRefersTo = null;
  }

  //------------------------------------------------------------------
  internal SortKey Insert(int index)
  {
    SortKey sortKey = CreateDefaultSortKey();
    // List.Insert accepts an index from 0 to Count and throws ArgumentOutOfRangeException
    // otherwise.
    sortKeys.Insert(index, sortKey);
    return sortKey;
  }

  //------------------------------------------------------------------
  internal void InitSortRange(IRange range)
  {
    sortRangeRect = Map.CreateSysRectangle(range);
    sortRangeRefersTo = Map.GetReferenceA1(range);
  }

  //------------------------------------------------------------------
  int RequestKey()
  {
    int requested = 0;
    // A linear scan per candidate; with n keys at most n + 1 values are tried.
    while (ValueIsInSortKeys(requested))
      requested++;
    return requested;
  }

  //------------------------------------------------------------------
  bool ValueIsInSortKeys(int value)
  {
    for (int i = 0; i < sortKeys.Count; i++)
    {
      if (sortKeys[i].Key == value)
        return true;
    }
    return false;
  }

  List<SortKey> sortKeys;
  SortOrientation orientation;
  bool header;
  CellIndex sortRangeRect;
  string sortRangeRefersTo;
  object dataRange;
}

/// <summary>
/// Private class containing recently used sorts.
/// </summary>
/// <preliminary/>
class SortManager
{
  //------------------------------------------------------------------
  internal SortManager(Workbook book)
  {
    this.book = book;
    this.sortRanges = new LinkedList<SortRange>();
  }

  //------------------------------------------------------------------
  internal void AddSortRange(SortRange range)
  {
    // SortRange does not override Equals, so only the same instance counts as a duplicate. A
    // repeat is ignored rather than moved to the end.
    if (!sortRanges.Contains(range))
    {
      sortRanges.AddLast(range);
      TruncateToMaximumSize();
      Log();
    }
  }

  //------------------------------------------------------------------
  internal SortRange GetSortRange(string sortRangeAddress)
  {
    // Searches from the most recently added range. String.Equals is ordinal and case-sensitive,
    // and null is returned when nothing matches.
    for (LinkedListNode<SortRange> node = sortRanges.Last; node != null; node = node.Previous)
    {
      SortRange sortRange = node.Value;
      if (String.Equals(sortRange.SortRangeRefersTo, sortRangeAddress))
        return sortRange;
    }
    return null;
  }

  //------------------------------------------------------------------
  void TruncateToMaximumSize()
  {
    // With a limit of 5, adding a sixth range disposes and removes the first one added. Any other
    // holder of that range then sees null keys.
    while (sortRanges.Count > MAXIMUM_SORT_RANGES)
    {
      sortRanges.First.Value.Dispose();
      sortRanges.RemoveFirst();
    }
  }

  //------------------------------------------------------------------
  [Conditional("DEBUG")]
  void Log()
  {
  }

  const int MAXIMUM_SORT_RANGES = 5;

  Workbook book;
  LinkedList<SortRange> sortRanges;
}

/// <summary>
/// Private class containing registered SortOptionsChanged event arguments.
/// </summary>
class SortOptionsChangedEventArgs : EventArgs
{
  internal SortOptionsChangedEventArgs(string sortRange, SortOptionsProperties properties)
  {
    this.sortRange = sortRange;
    this.properties = properties;
  }
  internal string SortRange { get { return sortRange; } }
  internal SortOptionsProperties Properties { get { return properties; } set { properties = value; } }
  /// <summary>
  /// True only when the flags equal AllProperties exactly, not when they merely include some of
  /// them.
  /// </summary>
  internal bool AllPropertiesChanged { get { return properties == SortOptionsProperties.AllProperties; } }
  /// <summary>
  /// A single shared instance, so assigning its Properties changes it for every user.
  /// </summary>
  internal static readonly SortOptionsChangedEventArgs Empty = new SortOptionsChangedEventArgs(null, SortOptionsProperties.None);

  string sortRange;
  SortOptionsProperties properties;
}
