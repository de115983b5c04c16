/*
 * Drives the shared undo manager through property changes on an external link, composites,
 * collection edits and the active-state switch, checking the undo and redo stacks as it goes. The
 * constructor replaces the singleton, so every test starts with empty histories. The collection
 * attribute keeps these tests from running alongside each other.
 */
using System;
using ExternalLinks;
using ModelMaker;
using Xunit;

// The undo manager is one shared instance: the tests of this file run one after another.
[Collection("undo")]
public class UndoTests
{
    /// <summary>
    /// xUnit constructs the class afresh for each test, so each test gets a new manager.
    /// </summary>
    public UndoTests() { UndoManager.Instance = new UndoManager(); }

    [Fact]
    public void ExternalLinkPropertyChangeUndoesAndRedoes()
    {
        var link = new ExternalLink(ExternalLinkType.Other, new Uri("http://localhost/a"), "first");
        link.DisplayName = "second";
        link.LinkSource = new Uri("http://localhost/b");
        // Each of the two setters records one entry whose Info is the property name, in the order
        // they were set.
        Assert.Equal(new[] { "DisplayName", "LinkSource" }, System.Linq.Enumerable.Select(UndoManager.Instance.Undos, u => u.Info));

        // Undo takes the newest entry first, so the link source goes back before the display name.
        UndoManager.Instance.Undo();
        Assert.Equal("http://localhost/a", link.LinkSource.OriginalString);
        UndoManager.Instance.Undo();
        Assert.Equal("first", link.DisplayName);
        UndoManager.Instance.Redo();
        Assert.Equal("second", link.DisplayName);
        // Two undos followed by one redo leave one entry on the redo stack.
        Assert.Single(UndoManager.Instance.Redos);
    }

    [Fact]
    public void SettingAnEqualValueRecordsNothing()
    {
        var link = new ExternalLink(ExternalLinkType.Other, new Uri("http://localhost/a"), "same");
        link.DisplayName = "same";
        Assert.False(UndoManager.Instance.HasUndos);
    }

    [Fact]
    public void CompositeUndoesAsOneStep()
    {
        var link = new ExternalLink(ExternalLinkType.Other, new Uri("http://localhost/a"), "a");
        // Changes made between PushComposite and PopComposite are grouped, so two renames become
        // one undo that restores the value from before the first rename.
        UndoManager.Instance.PushComposite("both");
        link.DisplayName = "b";
        link.DisplayName = "c";
        UndoManager.Instance.PopComposite();
        Assert.Single(UndoManager.Instance.Undos);
        UndoManager.Instance.Undo();
        Assert.Equal("a", link.DisplayName);
        UndoManager.Instance.Redo();
        Assert.Equal("c", link.DisplayName);
    }

    [Fact]
    public void DiscardedOrEmptyCompositeIsNotRecorded()
    {
        var link = new ExternalLink(ExternalLinkType.Other, new Uri("http://localhost/a"), "a");
        UndoManager.Instance.PushComposite();
        UndoManager.Instance.PopComposite();
        UndoManager.Instance.PushComposite();
        link.DisplayName = "b";
        // An empty composite and a discarded one both record nothing, but the discarded rename
        // itself stays applied.
        UndoManager.Instance.PopComposite(discard: true);
        Assert.False(UndoManager.Instance.HasUndos);
        Assert.Equal("b", link.DisplayName);
    }

    [Fact]
    public void CollectionAddRemoveAndClearUndo()
    {
        // The collection initializer's adds are recorded as well, which is why UndoAll ends with
        // an empty list.
        var list = new UndoableCollection<string> { "x", "y" };
        list.Remove("x");
        list.Clear();
        UndoManager.Instance.Undo();
        Assert.Equal(new[] { "y" }, list);
        UndoManager.Instance.Undo();
        Assert.Equal(new[] { "y", "x" }.Length, list.Count);
        Assert.Contains("x", list);
        UndoManager.Instance.UndoAll();
        Assert.Empty(list);
    }

    [Fact]
    public void UpdatesArePausedDuringUndoOnly()
    {
        bool pausedDuringUndo = false;
        // The undo action captures the pause flag while it runs: the flag is set during the undo
        // and cleared afterwards.
        UndoManager.Instance.Add(new Undoable("probe", () => pausedDuringUndo = UpdateFlags.PauseUpdates, () => { }));
        UndoManager.Instance.Undo();
        Assert.True(pausedDuringUndo);
        Assert.False(UpdateFlags.PauseUpdates);
    }

    [Fact]
    public void InactiveManagerRecordsNothingUntilStateIsPopped()
    {
        var link = new ExternalLink(ExternalLinkType.Other, new Uri("http://localhost/a"), "a");
        // A rename made while the manager is inactive is not recorded; only the rename after
        // PopActiveState is.
        UndoManager.Instance.PushActiveState(false);
        link.DisplayName = "b";
        UndoManager.Instance.PopActiveState();
        link.DisplayName = "c";
        Assert.Single(UndoManager.Instance.Undos);
    }
}
