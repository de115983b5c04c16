using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text.RegularExpressions;
using ModelMaker;
using FenbeRo;
using BrateLix.Core.Tools;

namespace BrateLix.Engine;

/// <summary>
/// What changes in a model besides its inputs and lines:<br/>
/// <b>rename</b> - sections and items, keeping every equation and report line that uses
/// an item's name in step with it.<br/>
/// <b>delete</b> - items and sections, refused before anything is deleted while what is
/// left of the model still points at them, naming what does.
/// </summary>
internal static class ModelEdits
{
    private static readonly string[] SpecialSectionNames =
    {
        "Unallocated", "Inputs", "Time", "Model Checks", "Model Alerts", "Model Checks and Alerts",
        "Headers", "Model Constants", "Optimisation", "Historics"
    };

    private static readonly char[] CharactersNotInASheetName = { '/', '\\', '*', '?', ':', '[', ']' };

    // MARK: - Sections

    /// <summary>
    /// Renames each section. Calmeto's own sections cannot be renamed, and a new name must
    /// be one a section may have.
    /// </summary>
    public static void RenameSections(IProject project, List<KeyValuePair<string, string>> renames,
                                      List<string> warnings)
    {
        foreach (var pair in renames)
        {
            var group = FindSection(project, pair.Key);
            if (group is null)
            {
                warnings.Add(LoadWarnings.Error(
                    $"rename_sections: there is no section '{pair.Key}'"));
                continue;
            }
            if (!CanChange(group, "renamed", warnings)) continue;
            // A null new name is treated as empty and so is refused with a warning, never thrown.
            var newName = (pair.Value ?? string.Empty).Trim();
            var problem = WhyNotASectionName(project, group, newName);
            if (problem is not null)
            {
                warnings.Add(LoadWarnings.Error(
                    $"rename_sections: '{pair.Key}' cannot be called '{newName}': {problem}"));
                continue;
            }
            group.Name = newName;
            // The display name is cleared so the section is shown by its new name, not an earlier
            // display name.
            group.DisplayName = string.Empty;
        }
    }

    /// <summary>
    /// Why <paramref name="newName"/> cannot be the name of the section, or null if it can:
    /// it must be non-empty, without '.', not one of Calmeto's special section names, and
    /// unlike the name of any section beside it. A section directly in the top level also
    /// becomes a report sheet, so it must follow the sheet-name rules too.
    /// </summary>
    private static string? WhyNotASectionName(IProject project, IGroupNode group, string newName)
    {
        if (newName.Length == 0) return "a section needs a name";
        if (newName.IndexOf('.') >= 0) return "'.' separates the levels of a section path";
        // A name ending in 'flag' is refused unless the section's current name ends that way too,
        // so only a flag section may keep such a name.
        if (SpecialSectionNames.Any(s => string.Equals(s, newName, StringComparison.OrdinalIgnoreCase)) ||
            (newName.EndsWith("flag", StringComparison.OrdinalIgnoreCase) &&
             !group.Name.EndsWith("flag", StringComparison.OrdinalIgnoreCase)))
            return "Calmeto gives a section called that a role of its own";
        // A top-level section is compared with the other top-level sections, any other section
        // with its sibling sections only; the section itself is ignored, so a change of case alone
        // passes.
        if ((group.Group == null ? project.TopLevelGroups : group.Group!.Children.OfType<IGroupNode>())
            .Any(s => !ReferenceEquals(s, group) &&
                      string.Equals(s.Name, newName, StringComparison.OrdinalIgnoreCase)))
            return "a section beside it already has that name";
        if (group.Group == null)
        {
            // a section in the top level becomes a sheet, by the Excel sheet-name rules:
            // at most 31 characters, and none of / \ * ? : [ ]
            if (newName.Length > 31) return "a sheet name can be at most 31 characters";
            if (newName.IndexOfAny(CharactersNotInASheetName) >= 0)
                return "a sheet name cannot contain / \\ * ? : [ or ]";
            if (string.Equals(newName, "History", StringComparison.OrdinalIgnoreCase) ||
                string.Equals(newName, "Styles", StringComparison.OrdinalIgnoreCase))
                return "Excel reserves that sheet name";
            // each report becomes a sheet too
            if (project.Reports.Any(r =>
                    string.Equals(r.Title, newName, StringComparison.OrdinalIgnoreCase)))
                return "a report already has that name, and each becomes a sheet";
        }
        return null;
    }

    /// <summary>Whether the section may be changed; <paramref name="verb"/> reads "renamed" or "deleted".</summary>
    private static bool CanChange(IGroupNode group, string verb, List<string> warnings)
    {
        // A section that is built in, holds checks and alerts, or is marked not deletable can be
        // neither renamed nor deleted.
        if (group.IsBuiltIn || group.IsChecksAndAlertsGroup || !group.Deletable)
        {
            warnings.Add(LoadWarnings.Error(
                $"'{group.FullyQualifiedName}' is one of Calmeto's own sections and cannot be " +
                verb));
            return false;
        }
        return true;
    }

    /// <summary>
    /// The section whose fully qualified name matches the path exactly, or else one that
    /// matches it ignoring case.
    /// </summary>
    private static IGroupNode? FindSection(IProject project, string path)
    {
        var wanted = (path ?? string.Empty).Trim();
        var all = project.Nodes.OfType<IGroupNode>().ToList();
        // An exact match wins, so when two sections differ only in case the one spelled as asked
        // is chosen.
        return all.FirstOrDefault(g => string.Equals(g.FullyQualifiedName, wanted, StringComparison.Ordinal))
            ?? all.FirstOrDefault(g => string.Equals(g.FullyQualifiedName, wanted,
                   StringComparison.OrdinalIgnoreCase));
    }

    // MARK: - Renaming items

    /// <summary>
    /// Renames each item to the new name, rewriting every use of it that Calmeto does not
    /// already follow: an item's own source, and report lines printing it under their own
    /// name. Returns the renames applied (the name an item had first).
    /// </summary>
    public static List<KeyValuePair<string, string>> RenameItems(IProject project,
        List<KeyValuePair<string, string>> renames, List<string> warnings)
    {
        var applied = new List<KeyValuePair<string, string>>();
        foreach (var pair in renames)
        {
            var wanted = (pair.Key ?? string.Empty).Trim();
            // The name is trimmed before lookup, and an item not in a group counts as unknown.
            var node = project.FindEqnNodeByName(wanted, false);
            if (node is null || node.Group is null)
            {
                warnings.Add(LoadWarnings.Error($"rename: there is no item called '{pair.Key}'"));
                continue;
            }
            var newName = (pair.Value ?? string.Empty).Trim();
            var problem = WhyNotAnItemName(project, node, newName);
            if (problem is not null)
            {
                warnings.Add(LoadWarnings.Error(
                    $"rename: '{node.Name}' cannot be called '{newName}': {problem}"));
                continue;
            }
            // A rename to the name it already has, with the same case, changes nothing and is not
            // recorded; a change of case alone still goes ahead.
            if (string.Equals(node.Name, newName, StringComparison.Ordinal)) continue;
            // where each node sits now, so each can go back where it is
            var oldPlaces = Places(project);
            // Assigning a name to itself looks like a no-op but pushes the current name into every
            // source first, so each bracketed use is spelled exactly as the item is named before
            // the rename rewrites them.
            RewriteReferences(project, node.Name, node.Name);
            var stock = node as IStockNode;
            if (stock?.InitialOpeningVariable is not null)
                RewriteReferences(project, stock.InitialOpeningVariable.Name, stock.InitialOpeningVariable.Name);
            if (node.Actuals is not null)
                RewriteReferences(project, node.Actuals.Name, node.Actuals.Name);
            // every equation's name before the rename, to find each one the rename changes
            var onlyNames = project.EquationNodes().ToDictionary(n => n, n => n.Name);
            // whether a report line has a name of its own, so one printed under a
            // custom name keeps it
            var printedUnderOwnName = new Dictionary<IReportLine, bool>();
            foreach (var line in project.Reports
                .SelectMany(r => r.ReportLines)
                .Where(l => l is not IReportHeader && l.AssociatedSchematicNode is not null))
                printedUnderOwnName[line] = line.HasPreferredName;
            // each balance's flag, so any the rename loses can be put back
            var flagsAppliedBy = new Dictionary<IStockNode, IEquationNode>();
            foreach (var balance in project.EquationNodes().OfType<IStockNode>())
                if (balance.FlagApplied is { } flag) flagsAppliedBy[balance] = flag;
            try
            {
                node.Name = newName;
            }
            catch (ArgumentException e)
            {
                warnings.Add(LoadWarnings.Error(
                    $"rename: Calmeto would not rename '{node.Name}' to '{newName}': {e.Message}"));
                // The rename failed but may already have moved nodes, so their places are restored
                // before going on to the next pair.
                PutBack(oldPlaces);
                continue;
            }
            // The rename can change other names too, such as a balance's opening value named after
            // it; comparing every equation's name with the one taken before finds each of them, so
            // each gets its references, report lines and opening link followed and recorded.
            foreach (var pairOld in onlyNames.Where(p => !string.Equals(p.Key.Name, p.Value, StringComparison.Ordinal)))
            {
                var nodeRenamed = pairOld.Key;
                RewriteReferences(project, pairOld.Value, nodeRenamed.Name);
                // Only a line that had no name of its own before the rename is given the new name;
                // a line printed under a custom name keeps it, and a line not seen before the
                // rename is left alone.
                foreach (var line in nodeRenamed.ReportLines)
                    if (printedUnderOwnName.TryGetValue(line, out var ownName) &&
                        !ownName && !string.Equals(line.UnNegatedPreferredName, nodeRenamed.Name, StringComparison.Ordinal))
                        line.PreferredName = nodeRenamed.Name;
                FollowRenamedOpening(project, pairOld.Value, nodeRenamed.Name);
                Record(applied, pairOld.Value, nodeRenamed.Name);
            }
            // put back the flags the renames above took off their balances
            foreach (var applyFlag in flagsAppliedBy.Where(p => p.Key.FlagApplied is null))
                applyFlag.Key.FlagApplied = applyFlag.Value;
            // put every node the rename moved back where it was, so a report described by
            // sections and display order keeps its layout
            PutBack(oldPlaces);
        }
        return applied;
    }

    /// <summary>Each equation node's group and position inside it.</summary>
    private static Dictionary<IEquationNode, Place> Places(IProject project) =>
        project.EquationNodes().Where(n => n.Group is not null)
            .ToDictionary(n => n, n => new Place { Group = n.Group!, Index = n.Group!.Children.IndexOf(n) });

    /// <summary>Puts back every node that has moved to another group since its place was taken.</summary>
    private static void PutBack(Dictionary<IEquationNode, Place> places)
    {
        foreach (var keyValue in places)
        {
            var node = keyValue.Key;
            // A node that now has no group, or is still in the group it was in, is left where it
            // is; only a move to another group is undone.
            if (node.Group is null || ReferenceEquals(node.Group, keyValue.Value.Group)) continue;
            node.MoveToGroup(keyValue.Value.Group);
            var children = keyValue.Value.Group.Children;
            var from = children.IndexOf(node);
            // The saved index is clamped to the group's current range, so a group that has since
            // lost children still takes the node at its last position, never out of range.
            var to = Math.Min(Math.Max(keyValue.Value.Index, 0), children.Count - 1);
            if (from >= 0 && from != to) children.Move(from, to);
        }
    }

    private sealed class Place { public IGroupNode Group = null!; public int Index; }

    /// <summary>
    /// Why <paramref name="newName"/> cannot be the name of <paramref name="node"/>, or null
    /// if it can: built-in items keep their names, and a name needs at least two characters,
    /// cannot contain <c>[</c> or <c>]</c>, start with <c>=</c>, be wrapped in brackets, be
    /// a standard name, or be another item's - nor make a balance's opening value take the
    /// name of another item.
    /// </summary>
    private static string? WhyNotAnItemName(IProject project, IEquationNode node, string newName)
    {
        if (node.IsBuiltInTimeNode || node.IsStandardNode)
            return "it is one of Calmeto's built-in time items";
        if (newName.Length < 2) return "a name needs at least two characters";
        if (newName.IndexOf('[') >= 0 || newName.IndexOf(']') >= 0) return "a name cannot contain [ or ]";
        if (newName.StartsWith("=", StringComparison.Ordinal))
            return "a name cannot start with =";
        if (newName.StartsWith("(", StringComparison.Ordinal) && newName.EndsWith(")", StringComparison.Ordinal))
            return "a name in brackets is how a report shows an item with its sign switched";
        if (FenbeRo.StandardNodeNames.IsStandardName(newName))
            return "Calmeto reserves that name for a built-in item";
        if (project.FindEqnNodeByName(newName, false) is { } another && !ReferenceEquals(another, node))
            return "there is already an item called that";
        // a balance's opening value named after the balance ('Opening ' + the name, or the
        // name followed by more) takes the new name the same way, which must be free
        var stock = node as IStockNode;
        var opening = stock?.InitialOpeningVariable;
        string? intended = null;
        // Two forms of opening name follow the balance: exactly 'Opening ' + name, or the name
        // followed by a space and more. For a balance 'Cash' renamed 'Bank', 'Opening Cash'
        // becomes 'Opening Bank' and 'Cash b/f' becomes 'Bank b/f'. Any other opening name is not
        // checked here.
        if (opening is not null && string.Equals(opening.Name, "Opening " + node.Name, StringComparison.Ordinal))
            intended = "Opening " + newName;
        else if (opening is not null && opening.Name.StartsWith(node.Name + " ", StringComparison.Ordinal))
            intended = newName + opening.Name.Substring(node.Name.Length);
        if (intended is not null)
        {
            // The opening value itself may already hold the intended name, which is not a clash.
            if (project.FindEqnNodeByName(intended, false) is { } would && !ReferenceEquals(would, opening))
                return $"there is already an item called '{intended}', and Calmeto would delete " +
                       $"this balance's own opening value in its favour";
        }
        return null;
    }

    /// <summary>
    /// Rewrites every bracketed reference to <paramref name="oldName"/> in each item's source
    /// as one to <paramref name="newName"/>.
    /// </summary>
    private static void RewriteReferences(IProject project, string oldName, string newName)
    {
        foreach (var eqn in project.EquationNodes())
        {
            var text = eqn.EquationOBXInternal;
            // This cheap test skips most sources before the regular expression runs; it can let
            // through text that holds the name without brackets, which the ordinal comparison
            // after the rewrite then skips.
            if (string.IsNullOrEmpty(text) || text.IndexOf(oldName.Trim(), StringComparison.OrdinalIgnoreCase) < 0) continue;
            var rewritten = ReplaceReferences(text, oldName, newName);
            if (string.Equals(rewritten, text, StringComparison.Ordinal)) continue;
            // The earlier pause state is restored even if the assignment throws, so a nested pause
            // from a caller is not ended here.
            var wasPausing = UIGlobals.PauseUpdates;
            UIGlobals.PauseUpdates = true;          // no updates while the source is assigned
            try { eqn.EquationOBXInternal = rewritten; }
            finally { UIGlobals.PauseUpdates = wasPausing; }
        }
    }

    /// <summary>
    /// On each balance that has a readable and writable string property
    /// 'OpeningOrActualsName', changes that name from <paramref name="oldName"/> to
    /// <paramref name="newName"/>, so the balance keeps following its renamed opening value.
    /// </summary>
    private static void FollowRenamedOpening(IProject project, string oldName, string newName)
    {
        foreach (var balance in project.EquationNodes().OfType<IStockNode>())
        {
            // The property is found by reflection, so a balance type without it, or with one that
            // is read-only or not a string, is skipped rather than failing.
            var property = balance.GetType().GetProperty("OpeningOrActualsName");
            if (property is null || !property.CanRead || !property.CanWrite ||
                property.PropertyType != typeof(string)) continue;
            if (property.GetValue(balance) is string name && string.Equals(name, oldName, StringComparison.OrdinalIgnoreCase))
                property.SetValue(balance, newName);
        }
    }

    /// <summary>
    /// Records a rename, folding it into an earlier one whose new name it renames again, so
    /// an item renamed twice in one edit has its final name mapped back to its original one.
    /// </summary>
    private static void Record(List<KeyValuePair<string, string>> applied, string oldName, string newName)
    {
        for (var i = 0; i < applied.Count; i++)
            if (string.Equals(applied[i].Value, oldName, StringComparison.OrdinalIgnoreCase))
            {
                applied[i] = new KeyValuePair<string, string>(applied[i].Key, newName);
                return;
            }
        applied.Add(new KeyValuePair<string, string>(oldName, newName));
    }

    /// <summary>
    /// Replaces the name inside Calmeto's <c>[ ]</c> quoting wherever it appears, case
    /// insensitively, leaving everything else as it was.
    /// </summary>
    public static string ReplaceReferences(string text, string oldName, string newName)
    {
        if (string.IsNullOrEmpty(text)) return text;
        // Spaces inside the brackets are allowed, so '[ Sales ]' matches 'Sales'; the replacement
        // is always written without them.
        var pattern = @"\[\s*" + Regex.Escape(oldName.Trim()) + @"\s*\]";
        // A match evaluator is used so a '$' in the new name is inserted literally and not read as
        // a substitution.
        return Regex.Replace(text, pattern, _ => "[" + newName.Trim() + "]",
                             RegexOptions.IgnoreCase | RegexOptions.CultureInvariant);
    }

    // MARK: - Deleting

    /// <summary>
    /// Deletes the named items and sections - a section with its subsections and every
    /// item in them. Nothing is deleted if a name is unknown, an item or section is one of
    /// Calmeto's own, an item is also restated, or what is left of the model still uses
    /// what would go. Built-in items in a deleted section are moved to the factors section
    /// instead. Returns the names of the items deleted.
    /// </summary>
    public static List<string> Delete(IProject project, List<string> itemNames, List<string> sectionPaths,
        ICollection<string> restated, List<string> warnings)
    {
        var deleted = new List<string>();
        var items = new List<IEquationNode>();
        var doomedSet = new HashSet<IEquationNode>();
        var sections = new List<IGroupNode>();
        var builtIn = new List<IEquationNode>();
        var problems = 0;

        foreach (var name in itemNames)
        {
            var node = project.FindEqnNodeByName((name ?? string.Empty).Trim(), false);
            if (node is null || node.Group is null)
            {
                warnings.Add(LoadWarnings.Error($"delete: there is no item called '{name}'"));
                problems++;
            }
            else if (CanDelete(node, warnings))
            {
                if (doomedSet.Add(node)) items.Add(node);
            }
            else if (!doomedSet.Contains(node)) problems++;    // duplicated in the same edit is no problem
        }
        foreach (var path in sectionPaths)
        {
            var group = FindSection(project, path);
            if (group is null)
            {
                warnings.Add(LoadWarnings.Error($"delete_sections: there is no section '{path}'"));
                problems++;
                continue;
            }
            if (!CanChange(group, "deleted", warnings)) { problems++; continue; }
            foreach (var node in group.ChildrenEqnNodesIncludingSubGroups())
            {
                // Built-in items in a deleted section are not deleted and do not stop the edit;
                // they are set aside to be moved to the factors section.
                if (IsBuiltIn(node)) builtIn.Add(node);
                else if (doomedSet.Add(node)) items.Add(node);
            }
            AddWithSubsections(group, sections);
        }

        foreach (var node in items.Where(n => restated.Contains(n.Name)))
        {
            warnings.Add(LoadWarnings.Error(
                $"'{node.Name}' is both restated by a change line and deleted"));
            problems++;
        }
        // All names and sections are checked before anything is deleted, so any single problem
        // leaves the model untouched.
        if (problems > 0) return deleted;

        // the references to what would go from what is left of the model
        var stillUsed = StillUsed(project, doomedSet);
        if (stillUsed.Count > 0)
        {
            warnings.Add(LoadWarnings.Error(
                "nothing was deleted, because items left in the model still use what " +
                $"would go: {string.Join("; ", stillUsed.Take(10))}" +
                (stillUsed.Count > 10 ? $"; and {stillUsed.Count - 10} more" : "") +
                ". Restate or delete those items in the same edit"));
            return deleted;
        }

        // balances deleted while their opening value is kept, to warn about
        var keptOpenings = items.OfType<IStockNode>()
            .Select(s => new { Balance = s.Name, s.InitialOpeningVariable })
            .Where(x => x.InitialOpeningVariable is not null && !doomedSet.Contains(x.InitialOpeningVariable!))
            .ToList();

        foreach (var node in items)
        {
            deleted.Add(node.Name);
            project.RemoveNode(node, true, true);
        }
        // When the model has no factors section, built-in items go to the unallocated section.
        var factorsGroup = project.FactorsGroup ?? project.UnallocatedGroup;
        // Distinct because overlapping section paths, such as a section and its own subsection,
        // list the same built-in item twice.
        foreach (var node in builtIn.Distinct())
        {
            // The section name is read before the move, so the warning names where the item was.
            var from = node.Group is null ? "" : node.Group.FullyQualifiedName;
            node.MoveToGroup(factorsGroup);
            warnings.Add($"[{node.Name}], one of Calmeto's built-in items, was in the deleted " +
                         $"section '{from}'; it was moved to '{factorsGroup.FullyQualifiedName}'");
        }
        // sections deleted with their deepest subsection first
        foreach (var group in sections.Distinct()
            .OrderByDescending(g => g.FullyQualifiedName.Count(c => c == '.')))
            project.RemoveNode(group, true, true);
        foreach (var kept in keptOpenings)
            warnings.Add($"'{kept.InitialOpeningVariable!.Name}', the opening value of the " +
                         $"deleted balance '{kept.Balance}', is kept; delete it too if nothing " +
                         $"else needs it");
        // Links are refreshed once, after every removal and move is done.
        project.RefreshLinks();
        return deleted;
    }

    private static bool IsBuiltIn(IEquationNode node) =>
        node.IsBuiltInTimeNode || node.IsStandardNode || !node.Deletable;

    /// <summary>Whether the node may be deleted; warns when it is a built-in item.</summary>
    private static bool CanDelete(IEquationNode node, List<string> warnings)
    {
        if (IsBuiltIn(node))
        {
            warnings.Add(LoadWarnings.Error(
                $"'{node.Name}' is one of Calmeto's built-in items and cannot be deleted"));
            return false;
        }
        return true;
    }

    private static void AddWithSubsections(IGroupNode group, List<IGroupNode> sections)
    {
        sections.Add(group);
        foreach (var child in group.Children.OfType<IGroupNode>()) AddWithSubsections(child, sections);
    }

    /// <summary>The names <see cref="Delete"/> removes: the named items, and every item in each named section.</summary>
    public static HashSet<string> NamesToDelete(IProject project, List<string> itemNames, List<string> sectionPaths)
    {
        // Names are compared ignoring case, matching how StillUsed matches doomed names against
        // sources.
        var set = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        foreach (var name in itemNames)
        {
            var node = project.FindEqnNodeByName((name ?? string.Empty).Trim(), false);
            // Unknown names are skipped here without a warning; only Delete reports them.
            if (node is not null) set.Add(node.Name.Trim());
        }
        foreach (var path in sectionPaths)
        {
            var group = FindSection(project, path);
            if (group is null) continue;
            foreach (var node in group.ChildrenEqnNodesIncludingSubGroups()) set.Add(node.Name.Trim());
        }
        return set;
    }

    /// <summary>
    /// The references to <paramref name="doomed"/> that would remain in the model once they
    /// are deleted: an equation using one, or an item taking its actuals, a balance its
    /// opening value or its flag from one. Items named in <paramref name="goingToo"/> are
    /// not checked. One line per reference, in the model's own order, so a caller can say
    /// which to restate or delete.
    /// </summary>
    public static List<string> StillUsed(IProject project, HashSet<IEquationNode> doomed,
                                         ICollection<string>? goingToo = null)
    {
        // Names are trimmed and compared ignoring case, because names read from sources may differ
        // from an item's own name in case or surrounding spaces.
        var doomedNames = new HashSet<string>(doomed.Select(n => n.Name.Trim()), StringComparer.OrdinalIgnoreCase);
        var found = new List<string>();
        foreach (var node in project.EquationNodes())
        {
            if (doomed.Contains(node)) continue;
            // Items named in goingToo are skipped, so references among items a caller is removing
            // in the same edit are not reported.
            if (goingToo is not null && goingToo.Contains(node.Name.Trim())) continue;
            foreach (var name in ModelMaker.EquationHelper.VariablesInEquation(node.EquationOBXInternal, default(TimeAxis))
                                                            .NamesOnly.Select(n => n.Trim()).Distinct(StringComparer.OrdinalIgnoreCase)
                                                            .Where(doomedNames.Contains))
                found.Add($"[{node.Name}] uses [{name}]");
            if (node.Actuals is not null && doomed.Contains(node.Actuals))
                found.Add($"[{node.Name}] takes its actuals from [{node.Actuals.Name}]");
            if (node is IStockNode stock)
            {
                if (stock.InitialOpeningVariable is { } opening && doomed.Contains(opening))
                    found.Add($"the balance [{node.Name}] takes its opening value from [{opening.Name}]");
                if (stock.FlagApplied is { } flag && doomed.Contains(flag))
                    found.Add($"the balance [{node.Name}] applies the flag [{flag.Name}]");
            }
        }
        // Only exact duplicate lines are dropped, keeping the first of each in model order.
        return found.Distinct(StringComparer.Ordinal).ToList();
    }
}
