using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using ModelMaker;
using ModelMaker.Models;
using FenbeRo;
using BrateLix.Core.Tools;

namespace BrateLix.Engine
{
    /// <summary>Assembles the substrate's <see cref="ObxDocument"/> into an <see cref="IProject"/> in memory (never saved).</summary>
    internal static class ModelBuilder
    {
        /// <summary>The most <c>&lt;p&gt;</c> overrides one base line takes; the extras
        /// are reported rather than written.</summary>
        const int MaxOverridesPerItem = 8;

        /// <summary>The test for a numeric dimension element: an optional
        /// sign, digits, and at most one decimal point.</summary>
        static readonly Regex NumericElementRegex = new Regex(@"^[+-]?(?=.*\d)\d*\.?\d*$");

        /// <summary>Builds the project. Warnings collect every dropped tag, unknown dimension,
        /// and unparseable line — the failure mode is dropping metadata loudly, never silently.</summary>
        public static IProject Build(ObxDocument doc, List<string> warnings)
        {
            Project project = new Project(NodeFactory.Instance);
            project.EnsurePredefinedNodes();
            project.Reset(true);

            RegisterDimensionDeclarations(project, doc.Dimensions, warnings);

            // New top-level groups are inserted from this position onward, and the index moves on
            // only when a section actually creates one, so new sheets keep the order of the file.
            int tlgIndex = 3;
            Dictionary<string, IGroupNode> groupCache = new Dictionary<string, IGroupNode>(StringComparer.Ordinal);
            foreach (IGroupNode g in project.Nodes.OfType<IGroupNode>())
                groupCache[g.FullyQualifiedName] = g;

            foreach (ObxSection section in doc.Sections)
            {
                // Time.Parameters is matched case-sensitively here, while an edit matches it the
                // same way but reads its keys without regard to case.
                if (string.Equals(section.Name, "Time.Parameters", StringComparison.Ordinal))
                {
                    ProcessTimeParameters(section.RawLines, project, warnings);
                    continue;
                }
                // The count before and after the lookup is the only sign that a new top-level
                // group was inserted, since a cached or existing group leaves the count unchanged.
                int tlgCountBefore = project.TopLevelGroups.Count();
                IGroupNode destGroup = GetOrMakeGroupOfFullyQualifiedName(section.Name, project, tlgIndex, groupCache);
                if (project.TopLevelGroups.Count() > tlgCountBefore) tlgIndex++;
                // A section name that resolves to no group puts its items in the unallocated group
                // rather than dropping them.
                if (destGroup == null) destGroup = project.UnallocatedGroup;

                ApplyTableAxis(project, destGroup, section, warnings);

                List<NameAndFormula> items = new List<NameAndFormula>();
                foreach (string raw in section.RawLines)
                {
                    NameAndFormula item = ObxMarkup.ParseNameAndFormula(raw);
                    if (item == null)
                    {
                        warnings.Add(SkipWarning(section.Name, raw));
                        continue;
                    }
                    items.Add(item);
                }
                // Period-window overrides (<p>) in the file compose into base-line
                // expressions before the items are applied — see ComposePeriodOverrides.
                foreach (NameAndFormula item in ComposePeriodOverrides(items, section.Name, warnings))
                    ApplyFormulaLine(project, destGroup, item, warnings);
            }

            // Seeding runs after every section so that a Time.Parameters line or a section item
            // already holding a standard time item's equation keeps it; seeding only fills what is
            // empty.
            SeedStandardTimeItems(project, warnings);

            BuildReports(project, doc.Reports, warnings);

            // Runs last because constancy depends on every formula and report having been applied.
            MarkOpeningBalances(project);

            return project;
        }

        /// <summary>Marks the opening of every stock whose opening is a constant
        /// as an opening balance.</summary>
        private static void MarkOpeningBalances(IProject project)
        {
            // The constancy results are worked out once for the whole project and hold only inside
            // this block.
            using (FormulaConstancy.Use(FormulaConstancy.WorkOut(project)))
            {
                // The stock list is copied first so that setting flags cannot disturb the
                // enumeration.
                foreach (IStockNode stock in project.EquationNodes().OfType<IStockNode>().ToList())
                {
                    IEquationNode opening = stock.InitialOpeningVariable;
                    // A stock that serves as its own opening is skipped, so only a separate
                    // opening item is flagged.
                    if (opening != null && opening != stock && FormulaConstancy.TreatAsConstant(opening))
                        opening.IsOpeningBalance = true;
                }
            }
        }

        /// <summary>Changes an already-built project to match the substrate's <see cref="ObxDocument"/> — the correction edit_model applies.</summary>
        public static void Merge(IProject project, ObxDocument doc, List<string> warnings,
                                 List<string> deleteReports = null, ICollection<string> deletedLater = null)
        {
            ObxSection timeline = doc.Sections.FirstOrDefault(x => string.Equals(x.Name, "Time.Parameters", StringComparison.Ordinal));

            // Only the top-level sheet part of each section name is kept, so "Inputs.Costs" counts
            // as the sheet "Inputs" when a new report title is checked against sheet names.
            List<string> sheetsInTheEdit = doc.Sections.Where(x => x != timeline).Select(x => x.Name.Split('.')[0].Trim()).ToList();
            // Report changes are only planned here; nothing is written to the reports until
            // ApplyReports near the end.
            ReportPlan plan = PlanReports(project, doc.Reports, deleteReports ?? new List<string>(), sheetsInTheEdit, warnings);
            // Nothing structural has changed yet: the items below are where the
            // edit lands in the model, so a report error found only then would
            // leave an edit that failed half applied.
            if (warnings.Any(LoadWarnings.IsError)) return;

            // Dimensions merge before the sections because sections that follow may name new
            // elements or dimensions in their <a>/<e> lines.
            List<DimensionChange> dimensionChanges = new List<DimensionChange>();
            MergeDimensionDeclarations(project, doc.Dimensions, warnings, dimensionChanges);
            if (warnings.Any(LoadWarnings.IsError)) return;

            // The timeline is changed before the sections, so section items see the new period
            // count, while the standard time items are rewritten only after the sections in
            // FinishTimelineChange.
            TimelineChange timelineChange = timeline == null ? null : MergeTimeParameters(project, timeline.RawLines, warnings);
            if (warnings.Any(LoadWarnings.IsError)) return;

            // In an edit, new top-level groups go in right after the project's built-in groups.
            int tlgIndex = project.NumberOfBuiltInGroups;

            Dictionary<string, IGroupNode> groupCache = new Dictionary<string, IGroupNode>(StringComparer.Ordinal);
            foreach (IGroupNode g in project.Nodes.OfType<IGroupNode>())
                groupCache[g.FullyQualifiedName] = g;
            RestateContext restate = new RestateContext();
            // Totals the report plan found unsummed are seeded here, so PrepareRestatement can let
            // such a total take a formula.
            restate.NoLongerTotals.UnionWith(plan.NoLongerTotals);

            foreach (ObxSection section in doc.Sections)
            {
                if (section == timeline) continue;
                // This is tested before the lookup, because the lookup adds a newly made group to
                // the cache.
                bool isNewSheet = !groupCache.ContainsKey(section.Name);
                int tlgCountBefore = project.TopLevelGroups.Count();
                IGroupNode destGroup = GetOrMakeGroupOfFullyQualifiedName(section.Name, project, tlgIndex, groupCache)
                    ?? project.UnallocatedGroup;
                if (project.TopLevelGroups.Count() > tlgCountBefore) tlgIndex++;

                if (section.AxisDimensionNames != null)
                {
                    // An existing sheet keeps its table axis; an <ax> that names the same
                    // dimensions in any order or case passes silently, and any other stops the
                    // whole section.
                    if (isNewSheet) ApplyTableAxis(project, destGroup, section, warnings);
                    else if (!SameNames(destGroup.DimensionsAcross, section.AxisDimensionNames))
                    {
                        warnings.Add(LoadWarnings.Error("section '" + section.Name + "': changing a section's table axis (<ax>) is not supported by edit_model yet"));
                        continue;
                    }
                }

                List<NameAndFormula> lines = new List<NameAndFormula>();
                foreach (string raw in section.RawLines)
                {
                    NameAndFormula item = ObxMarkup.ParseNameAndFormula(raw);
                    if (item == null)
                    {
                        // In an edit an unreadable line is an error, which blocks the change at
                        // the next error check by the caller; a build reports it the same way
                        // through SkipWarning.
                        warnings.Add(LoadWarnings.Error("section '" + section.Name + "': could not read the line: " + raw.Trim()));
                        continue;
                    }
                    lines.Add(item);
                }
                foreach (NameAndFormula item in ComposePeriodOverrides(lines, section.Name, warnings))
                    ApplyFormulaLine(project, destGroup, item, warnings, restate);
            }

            // Runs after the sections so that FinishTimelineChange can tell which standard time
            // items the edit restated and warn when the reseed overwrites them.
            if (timelineChange != null)
                FinishTimelineChange(project, timelineChange, restate, warnings);

            ApplyReports(project, plan, warnings);
            // Former totals are checked after the reports are applied, because whether an item is
            // still summed or shown depends on the reports as they now stand.
            CheckFormerTotals(project, plan, deletedLater, warnings);
            // Element references are checked last among the edits, against the formulas as
            // restated, so a formula the same edit rewrote is judged in its new form.
            CheckElementReferences(project, dimensionChanges, restate, warnings);
            // Links are refreshed once, after all structural changes, rather than after each line.
            project.RefreshLinks();
            MarkOpeningBalances(project);
        }

        /// <summary>
        /// Edit-only state carried across every section of one Merge call; a build passes no
        /// context, which is how the helper methods tell a build from an edit.
        /// </summary>
        private sealed class RestateContext
        {
            /// <summary>Every node the edit restated, so a stock met afterwards — as its own line, or as the implied stock of an <c>=OPEN</c> opening line — is restated rather than merely moved.</summary>
            public readonly HashSet<IEquationNode> Started = new HashSet<IEquationNode>();
            /// <summary>Totals a report the edit changed or deleted still summed, which a restatement may yet unmark.</summary>
            public readonly HashSet<IEquationNode> NoLongerTotals = new HashSet<IEquationNode>();
        }

        /// <summary>
        /// Makes a node ready to be restated by an edit, returning false when that
        /// cannot be done safely. The first statement clears its old value table and
        /// drops a dimension declaration that no longer fits; a later one is only
        /// accepted as a further dimensioned combination line.
        /// </summary>
        private static bool PrepareRestatement(IEquationNode existing, NameAndFormula item, RestateContext restate, List<string> warnings)
        {
            // Only a non-blank expression counts as a formula here; a blank restatement of a total
            // passes this check.
            if (existing.IsSumOfAbove && !string.IsNullOrWhiteSpace(item.Expression))
            {
                if (!restate.NoLongerTotals.Contains(existing))
                {
                    warnings.Add(LoadWarnings.Error("'" + item.Name + "' is a report total (the sum of the lines above it); it cannot be given a formula unless the same edit replaces its report with a line that does not mark it <t> or <st>"));
                    return false;
                }
                // A total given a formula stops being summed from the lines above.
                foreach (FenbeRo.IReportLine line in existing.ReportLines.Where(l => l.IsSumOfAbove).ToList())
                    line.IsSumOfAbove = false;
            }

            // A line counts as dimensioned only when it carries both <a> and <e>; an <a> without
            // <e> is a full statement and may not repeat.
            bool dimensioned = item.ApplicableDimensionNames != null && item.ComboElementNames != null;
            if (restate.Started.Contains(existing))
            {
                // A further <a>/<e> line adds one more combination to a node already restated, so
                // it must not clear the values the earlier lines stored.
                if (dimensioned) return true;
                warnings.Add(LoadWarnings.Error("'" + item.Name + "' is stated more than once in the changes"));
                return false;
            }
            restate.Started.Add(existing);

            // Old values are cleared only on the first statement, so earlier combination lines of
            // the same edit survive the later ones.
            ClearValueTable(existing);
            // Dimensions compare as a case-insensitive set, so reordering the same dimensions in
            // <a> keeps them; a line with no <a> strips every dimension.
            if (existing.HasDimensions && (item.ApplicableDimensionNames == null || !SameNames(existing.Dimensions, item.ApplicableDimensionNames)))
                existing.Dimensions = new MMDimensions();
            return true;
        }

        /// <summary>Drops a previous node's per-combination inputs; the restatement's own values follow on the emptied store.</summary>
        private static void ClearValueTable(IEquationNode node)
        {
            if (!node.HasMultipleInputValues()) return;
            // The empty combination stands for the store of an item without dimensions, so a plain
            // series is cleared as well as every per-combination row.
            List<MMElements> combinations = new List<MMElements> { new MMElements() };
            if (node.HasDimensions) combinations.AddRange(node.Dimensions.AllCombinations());
            foreach (MMElements combination in combinations)
                if (node.HasMultipleInputValues(combination)) node.RemoveMultipleInputValues(combination, true);
        }

        /// <summary>Gives a node the units an item names; "" restates a formula as unitless, and nothing else may ride along under that.</summary>
        private static void ApplyUnits(IEquationNode node, NameAndFormula item, RestateContext restate)
        {
            // In a build (no restate context) a blank unit leaves the node's units alone; only an
            // edit's blank unit resets them to unitless.
            if (!string.IsNullOrEmpty(item.Units)) node.Units = new Unit(item.Units);
            else if (restate != null && node.HasUnits) node.Units = new Unit();
        }

        /// <summary>True when the text is a value rather than a formula: it names no bracketed item.</summary>
        private static bool IsLiteral(string expression)
        {
            // For example "12.5" and "1, 2, 3" are literals, "[Sales] * 2" is not, and a blank or
            // whitespace-only text is neither literal nor formula.
            return !string.IsNullOrWhiteSpace(expression) && expression.IndexOf('[') < 0;
        }

        /// <summary>
        /// Order, case and repeated names are ignored: {Region, Product} equals ["product",
        /// "REGION"]. A null dimension list matches only an empty name list.
        /// </summary>
        private static bool SameNames(MMDimensions dimensions, List<string> names)
        {
            HashSet<string> current = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            if (dimensions != null) foreach (MMDimension d in dimensions) current.Add(d.Name);
            return current.SetEquals(names);
        }

        /// <summary>Brings a model's dimensions to the substrate's <c>&lt;d&gt;</c> declarations, which are the workbook's full truth: a changed element list applies through <see cref="MMDimension.Elements"/>, so values keyed to surviving elements carry over, and values keyed to removed elements are reported rather than silently lost.</summary>
        private static void MergeDimensionDeclarations(IProject project, List<ObxDimensionDeclaration> declarations,
                                                       List<string> warnings, List<DimensionChange> changes)
        {
            // Declarations the model does not hold yet are gathered and registered together at the
            // end, after every existing dimension has been brought up to date.
            List<ObxDimensionDeclaration> fresh = new List<ObxDimensionDeclaration>();
            foreach (ObxDimensionDeclaration decl in declarations)
            {
                MMDimension existing = project.Dimensions[decl.Name];
                if (existing == null) { fresh.Add(decl); continue; }

                MMElements declared;
                // The existing dimension is passed in, so element texts are validated against its
                // current kind; text that does not fit the kind throws instead of changing the
                // kind.
                try { declared = MMElements.GetInstanceIfElementsValid(decl.ElementTexts.ToArray(), existing); }
                catch (CalmetoElementInvalidException ex)
                {
                    warnings.Add(LoadWarnings.Error("dimension '" + decl.Name + "': " + ex.Message + " (an edit keeps a dimension's type: numeric, date or plain)"));
                    continue;
                }

                List<string> declaredNames = declared.Cast<MMElement>().Select(e => e.Name).ToList();
                // Duplicates are found without regard to case, so "North, north" is refused, while
                // the order test below is exact, so a change only in case still counts as a
                // change.
                List<string> duplicates = declaredNames.GroupBy(n => n, StringComparer.OrdinalIgnoreCase).Where(g => g.Count() > 1).Select(g => g.Key).ToList();
                if (duplicates.Count > 0)
                {
                    warnings.Add(LoadWarnings.Error("dimension '" + decl.Name + "': element(s) listed twice: " + string.Join(", ", duplicates)));
                    continue;
                }

                // The treatment is applied even when the element list stays the same, so an edit
                // can switch between alternatives and segments on its own.
                ApplyTreatment(existing, decl, warnings);
                List<string> currentNames = existing.Elements.Select(e => e.Name).ToList();
                // An identical, same-ordered list leaves the value store untouched and records no
                // change for the reference checks.
                if (!currentNames.SequenceEqual(declaredNames, StringComparer.Ordinal))
                {
                    DimensionChange change = ChangeElements(project, existing, declared, warnings);
                    if (change != null) changes.Add(change);
                }
            }
            RegisterDimensionDeclarations(project, fresh, warnings);
        }

        /// <summary>The element names a dimension change removed, and whether the kept ones moved.</summary>
        private sealed class DimensionChange
        {
            public MMDimension Dimension;
            public List<string> Removed = new List<string>();
            public bool KeptElementsMoved;
        }

        /// <summary>One saved per-combination value: the node, the elements' names, and the value.</summary>
        private sealed class StoredValues
        {
            public IEquationNode Node;
            public List<string> ElementNames;
            public object[] Values;
        }

        /// <summary>
        /// Rewrites a dimension's elements, preserving the value store: each node's
        /// per-combination values are kept on the elements that survive, moved when
        /// the surviving elements take new positions, and dropped only with an
        /// element that is gone.
        /// </summary>
        private static DimensionChange ChangeElements(IProject project, MMDimension dimension, MMElements declared, List<string> warnings)
        {
            // Carriers are matched by dimension name, regardless of case, before identity is
            // tested below.
            List<IEquationNode> carriers = project.EquationNodes()
                .Where(n => n.HasDimensions && n.Dimensions.Cast<MMDimension>().Any(d => string.Equals(d.Name, dimension.Name, StringComparison.OrdinalIgnoreCase))).ToList();
            List<IGroupNode> across = project.Nodes.OfType<IGroupNode>()
                .Where(g => g.DimensionsAcross != null && g.DimensionsAcross.Cast<MMDimension>().Any(d => string.Equals(d.Name, dimension.Name, StringComparison.OrdinalIgnoreCase))).ToList();
            // Every carrier must hold this very dimension object; an item holding a same-named
            // copy would keep the old elements after the shared list is rewritten, so the change
            // is refused entirely.
            if (carriers.Any(n => !n.Dimensions.Cast<MMDimension>().Any(d => d == dimension)) ||
                across.Any(g => !g.DimensionsAcross.Cast<MMDimension>().Any(d => d == dimension)))
            {
                warnings.Add(LoadWarnings.Error("dimension '" + dimension.Name + "': items hold separate copies of it, so changing its elements is not supported by edit_model"));
                return null;
            }

            // An element leaving takes its combinations with it: the store is
            // read out here and rewritten once the positions are known.
            List<StoredValues> storedValues = new List<StoredValues>();
            // Values are read out while the old element objects still exist, because the
            // combinations are keyed to those objects and would not resolve once the list is
            // cleared.
            foreach (IEquationNode node in carriers.Where(n => n.HasMultipleInputValues()))
                foreach (MMElements combination in node.Dimensions.AllCombinations())
                {
                    if (!node.HasMultipleInputValues(combination)) continue;
                    List<string> combinedFor = new List<string>();
                    for (int i = 0; i < node.Dimensions.Count; i++)
                    {
                        MMDimension nodeDimension = node.Dimensions[i];
                        // The element for each dimension is found by its parent's name, and by
                        // position only when no parent matches, so a combination whose order
                        // differs from the node's dimension order is still read correctly.
                        MMElement element = combination.Cast<MMElement>().FirstOrDefault(e => e.Parent != null && string.Equals(e.Parent.Name, nodeDimension.Name, StringComparison.OrdinalIgnoreCase)) ?? combination[i];
                        combinedFor.Add(element.Name);
                    }
                    storedValues.Add(new StoredValues { Node = node, ElementNames = combinedFor, Values = (object[])node.GetMultipleInputValues(combination) });
                    // Each row is removed as it is read so that none is left keyed to an element
                    // object that is about to vanish.
                    node.RemoveMultipleInputValues(combination, true);
                }
            // Anything still in the store at this point has no combination that could be read, so
            // the store is replaced wholesale.
            foreach (IEquationNode node in storedValues.Select(x => x.Node).Distinct().Where(n => n.HasMultipleInputValues()))
                ClearStrandedValues(node);

            List<string> oldNames = dimension.Elements.Select(e => e.Name).ToList();
            List<string> newNames = declared.Cast<MMElement>().Select(e => e.Name).ToList();
            // The element list is rewritten in place rather than swapped, so every node and group
            // that holds this dimension object sees the new elements.
            dimension.Elements.Clear();
            dimension.Elements.Parent = dimension;
            dimension.Elements.AddRange(declared.Cast<MMElement>().ToList());

            int valuesDropped = 0;
            foreach (StoredValues stored in storedValues)
            {
                MMElements combination = new MMElements();
                bool complete = true;
                // Saved names are matched against the new elements by name, so values follow a
                // kept element to its new position; if any one of its names is gone, the whole row
                // is dropped and counted.
                for (int i = 0; i < stored.Node.Dimensions.Count && complete; i++)
                {
                    MMDimension nodeDimension = stored.Node.Dimensions[i];
                    if (nodeDimension.Elements.Contains(stored.ElementNames[i])) combination.Add(nodeDimension.Elements[stored.ElementNames[i]]);
                    else complete = false;
                }
                if (complete) stored.Node.AddMultipleInputValues(combination, stored.Values);
                else valuesDropped++;
            }
            // A node whose every row was dropped is left with no values, and its equation is
            // blanked rather than left pointing at an empty store.
            foreach (IEquationNode node in storedValues.Select(x => x.Node).Distinct().Where(n => !n.HasMultipleInputValues()))
                node.EquationLocal = string.Empty;

            DimensionChange change = new DimensionChange { Dimension = dimension };
            change.Removed.AddRange(oldNames.Where(o => !newNames.Contains(o, StringComparer.OrdinalIgnoreCase)));
            List<string> introduced = newNames.Where(n => !oldNames.Contains(n, StringComparer.OrdinalIgnoreCase)).ToList();
            // Old A, B, C becoming A, C keeps the order A, C but moves C from third place to
            // second, so the second test below marks it as moved even though the first one passes.
            List<string> keptOldOrder = oldNames.Where(o => newNames.Contains(o, StringComparer.OrdinalIgnoreCase)).ToList();
            List<string> keptNewOrder = newNames.Where(n => oldNames.Contains(n, StringComparer.OrdinalIgnoreCase)).ToList();
            change.KeptElementsMoved = !keptOldOrder.SequenceEqual(keptNewOrder, StringComparer.OrdinalIgnoreCase)
                || keptNewOrder.Any(n => newNames.FindIndex(x => string.Equals(x, n, StringComparison.OrdinalIgnoreCase)) != oldNames.FindIndex(x => string.Equals(x, n, StringComparison.OrdinalIgnoreCase)));

            if (change.Removed.Count > 0)
                warnings.Add("dimension '" + dimension.Name + "': element(s) " + string.Join(", ", change.Removed) + " removed" + (valuesDropped > 0 ? ", with the " + valuesDropped + " row(s) of input values stored under them" : ""));
            if (introduced.Count > 0)
            {
                // Only nodes that held per-combination values before the change are counted, since
                // only those show blank cells for a new element.
                int holders = storedValues.Select(x => x.Node).Distinct().Count();
                warnings.Add("dimension '" + dimension.Name + "': new element(s) " + string.Join(", ", introduced)
                    + (holders > 0 ? " have no values yet in the " + holders + " input(s) that hold values per element; the workbook leaves them blank until those inputs are restated" : " added"));
            }
            return change;
        }

        /// <summary>Replaces a node's multiple-input store with an empty one through its runtime type, where that property is writable and concrete.</summary>
        private static void ClearStrandedValues(IEquationNode node)
        {
            // The store is reached through reflection on the runtime type because the interface
            // offers no way to replace it; the method does nothing when the property is absent,
            // read-only, or of an abstract or interface type that cannot be created.
            System.Reflection.PropertyInfo store = node.GetType().GetProperty("MultipleInputValues");
            if (store == null || !store.CanWrite || store.PropertyType.IsAbstract || store.PropertyType.IsInterface) return;
            store.SetValue(node, Activator.CreateInstance(store.PropertyType));
        }

        /// <summary>
        /// Warns about element names anything still writes that an edit removed —
        /// as a quoted literal or as a SELECT position that moved — naming the
        /// items but not guessing the intent. Items that carry a changed
        /// dimension, or use an item that does, are checked.
        /// </summary>
        private static void CheckElementReferences(IProject project, List<DimensionChange> changes, RestateContext restate, List<string> warnings)
        {
            // With no changed dimension there is nothing to look for, and the formula scan is
            // skipped.
            if (changes.Count == 0) return;
            // Carriers are compared by trimmed name, without regard to case, so that they match
            // the names read out of formula text.
            HashSet<string> carriers = new HashSet<string>(project.EquationNodes()
                .Where(n => n.HasDimensions && n.Dimensions.Cast<MMDimension>().Any(d => changes.Any(c => c.Dimension == d)))
                .Select(n => n.Name.Trim()), StringComparer.OrdinalIgnoreCase);
            var removed = changes.SelectMany(c => c.Removed.Select(e => new { Dimension = c.Dimension.Name, Element = e })).ToList();
            List<string> selectMisreferences = new List<string>();
            foreach (IEquationNode node in project.EquationNodes())
            {
                string text = node.EquationOBXInternal;
                if (string.IsNullOrEmpty(text)) continue;
                // A formula is scanned only when its own item carries a changed dimension or it
                // names an item that does; others cannot reach the removed elements.
                if (!carriers.Contains(node.Name.Trim()) && !ModelMaker.EquationHelper.VariablesInEquation(text, TimeAxis.Primary).NamesOnly.Any(n => carriers.Contains(n.Trim()))) continue;
                foreach (var entry in removed)
                    // A quoted match stays inside one pair of quotes.
                    if (Regex.IsMatch(text, "\"\\s*" + Regex.Escape(entry.Element) + "\\s*\"", RegexOptions.IgnoreCase | RegexOptions.CultureInvariant))
                    {
                        // The same finding is an error for an item the edit did not restate, which
                        // blocks the edit, and only a warning for one it restated, where the
                        // author has already seen the formula.
                        if (restate.Started.Contains(node))
                            warnings.Add("[" + node.Name + "] names \"" + entry.Element + "\", an element of '" + entry.Dimension + "' that the edit removes; check it means another");
                        else
                            warnings.Add(LoadWarnings.Error("[" + node.Name + "] names the element \"" + entry.Element + "\" of '" + entry.Dimension + "', which the edit removes; restate it in the same edit"));
                    }
                // Every formula that uses SELECT is collected, but it is reported only when some
                // kept element actually moved, and at most ten item names are listed.
                if (text.IndexOf("SELECT(", StringComparison.OrdinalIgnoreCase) >= 0) selectMisreferences.Add(node.Name);
            }
            if (selectMisreferences.Count > 0 && changes.Any(c => c.KeptElementsMoved))
                warnings.Add("the elements of " + string.Join(", ", changes.Where(c => c.KeptElementsMoved).Select(c => "'" + c.Dimension.Name + "'"))
                    + " moved, and SELECT picks an element by position: check " + string.Join(", ", selectMisreferences.Take(10).Select(n => "[" + n + "]")));
        }

        /// <summary>
        /// Supplies the standard time items a timeline needs — start date, period
        /// counter, primary periods in a year, and each period's start and end —
        /// in their groups, with formulas written for the primary time period.
        /// </summary>
        /// <param name="refresh">Rewrites the seeded equations even where one is
        /// already set: a timeline change edit must carry through to them, where a
        /// build seeds only what is absent.</param>
        private static void SeedStandardTimeItems(IProject project, List<string> warnings, bool refresh = false)
        {
            ITimeNode timeline = project.TimeNode(TimeAxis.Primary);
            if (timeline == null) return;
            // Inputs fall back to the factors group and then to the unallocated group, so the
            // seeded items always have a group to land in.
            IGroupNode inputs = project.InputsGroup ?? project.FactorsGroup ?? project.UnallocatedGroup;
            IGroupNode factors = project.FactorsGroup ?? project.UnallocatedGroup;

            timeStep primaryStep = timeline.TimeStep;
            // The start date is stored as a whole-day serial; any time of day on the timeline's
            // start is cut off.
            IEquationNode startDate = EnsureStandardTimeItem(project, inputs, StandardNameEnum.StartDate, true, ((int)timeline.StartDate.ToOADate()).ToString(CultureInfo.InvariantCulture), refresh);
            // The counter takes no refresh argument, so a timeline change never rewrites an
            // equation it already holds.
            IEquationNode weekly = EnsureStandardTimeItem(project, factors, StandardNameEnum.PeriodNumber, false, "PREVIOUSVALUE() + 1", units: "Counter");

            string periodsPerYear;
            string primaryPeriodStart;
            string extraMonths = null;
            // Finer-than-monthly steps get no periods-per-year figure and a start formula built
            // below from a fixed step; month-based steps take the start formula from TimePeriod.
            switch (primaryStep)
            {
                case timeStep.Minute:
                    periodsPerYear = "NA()"; primaryPeriodStart = null;
                    extraMonths = " + TIME(0,1,-1)";
                    break;
                case timeStep.Hour:
                    periodsPerYear = "NA()"; primaryPeriodStart = null;
                    extraMonths = " + TIME(1,0,-1)";
                    break;
                case timeStep.Day:
                    periodsPerYear = "NA()"; primaryPeriodStart = null;
                    extraMonths = " + TIME(23,59,59)";
                    break;
                case timeStep.Week:
                    periodsPerYear = "NA()"; primaryPeriodStart = null;
                    extraMonths = " + 7 - TIME(0,0,1)";
                    break;
                case timeStep.Month:
                case timeStep.Quarter:
                case timeStep.SemiAnnual:
                case timeStep.Year:
                    // The figure is written as invariant-culture text so that it reads back the
                    // same under any locale.
                    periodsPerYear = timeline.MonthsPerPeriod.ToString(CultureInfo.InvariantCulture);
                    // An empty string, as opposed to null, marks the month-based cases for the
                    // TimePeriod formula below.
                    primaryPeriodStart = string.Empty; // resolved below
                    break;
                default:
                    // An unknown step still seeds the items, only without start and end formulas,
                    // and leaves a plain warning rather than an error.
                    warnings.Add("standard time items: unsupported primary TIME PERIOD '" + primaryStep + "'; seeded without period formulas");
                    periodsPerYear = "NA()"; primaryPeriodStart = null;
                    break;
            }
            IEquationNode primaryCount = EnsureStandardTimeItem(project, inputs, StandardNameEnum.MonthsPerPeriod, true, periodsPerYear, refresh, "Months");

            // Month-based start formulas depend on the item names just seeded, which is why the
            // counter, start date and count items are created first.
            if (primaryPeriodStart != null && primaryPeriodStart.Length == 0)
                primaryPeriodStart = TimePeriod.ModelPeriodStartFormula(project.UseHybridTimeline, weekly.VarNameInEquationFormat, startDate.VarNameInEquationFormat, primaryCount.VarNameInEquationFormat);
            else if (primaryPeriodStart == null && extraMonths != null)
            {
                string olds;
                // The text added to the previous period's start each period: one day, one hour,
                // one minute, or, for a week, seven days.
                switch (primaryStep)
                {
                    case timeStep.Day: olds = " 1)"; break;
                    case timeStep.Hour: olds = " TIME(1,0,0) )"; break;
                    case timeStep.Minute: olds = " TIME(0,1,0) )"; break;
                    default: olds = " 7)"; break;
                }
                // For a daily timeline this produces IF([counter] =1, [start], PREVIOUSVALUE() +
                // 1), so the first period takes the start date and each later one adds a day.
                primaryPeriodStart = "IF(" + weekly.VarNameInEquationFormat + " =1, " + startDate.VarNameInEquationFormat + ", PREVIOUSVALUE() +" + olds;
            }
            IEquationNode primaryPeriodStartNode = EnsureStandardTimeItem(project, factors, StandardNameEnum.ModelPeriodStart, false, primaryPeriodStart, refresh);

            string primaryPeriodEnd = null;
            // A sub-monthly end is the start plus a fixed offset, so a week runs 7 days less one
            // second; a month-based end adds months with EDATE and steps back one day.
            if (primaryPeriodStart != null)
                primaryPeriodEnd = extraMonths != null
                    ? primaryPeriodStartNode.VarNameInEquationFormat + extraMonths
                    : "EDATE(" + primaryPeriodStartNode.VarNameInEquationFormat + ", " + primaryCount.VarNameInEquationFormat + ") - 1";
            // A null equation leaves the end item's existing equation untouched, so an unsupported
            // step does not wipe it.
            EnsureStandardTimeItem(project, factors, StandardNameEnum.ModelPeriodEnd, false, primaryPeriodEnd, refresh);
        }

        /// <summary>
        /// Adds the standard item when absent, settles its constancy while it holds
        /// no equation, and sets the equation only when it sets a definite one and
        /// the item is not already defined, unless <paramref name="refresh"/> asks
        /// for it to be rewritten. Units given are set where the item has none, as the desktop
        /// program sets them on its time items.
        /// </summary>
        private static IEquationNode EnsureStandardTimeItem(IProject project, IGroupNode destination,
                                                            StandardNameEnum standardName, bool isConstant, string standardEquation, bool refresh = false, string units = null)
        {
            // An existing standard item is reused wherever it sits; only a missing one is created
            // in the group given.
            IEquationNode node = project.FindStandardNode(standardName, true, true);
            bool created = false;
            if (node == null)
            {
                node = project.AddNewVariable();
                node.MoveToGroup(destination);
                node.Name = StandardNodeNames.StandardNameForNode(standardName);
                node.StandardName = standardName;
                created = true;
            }

            // Constancy is settled only on a new item, an input or a placeholder, never on a
            // calculation the user already wrote.
            if (created || node.IsInput || node.IsPlaceholder)
            {
                // Constancy is settled only while the item has no equation,
                // with updates paused around the setter.
                if (node.IsConstant != isConstant && string.IsNullOrWhiteSpace(node.EquationOBXInternal))
                {
                    // The previous pause setting is restored in the finally block, so an exception
                    // from the setter cannot leave updates paused.
                    bool pauseUpdates = UIGlobals.PauseUpdates;
                    UIGlobals.PauseUpdates = true;
                    try { node.IsConstant = isConstant; }
                    finally { UIGlobals.PauseUpdates = pauseUpdates; }
                }
            }

            // A null equation never overwrites anything, even with refresh set; refresh only lets
            // a definite equation replace one already present.
            if (standardEquation != null && (refresh || string.IsNullOrWhiteSpace(node.EquationOBXInternal)))
                node.EquationOBXInternal = standardEquation;
            // A placeholder made by a formula naming the item is reused here, so the test is for
            // missing units, not for a new item.
            if (units != null && node.Units == null)
                node.Units = new Unit(units);

            return node;
        }

        private static string SkipWarning(string sectionName, string raw)
        {
            // The line is cut to its first 80 characters so a very long line cannot flood the
            // warning list.
            string snippet = raw.Length > 80 ? raw.Substring(0, 80) : raw;
            return LoadWarnings.Error("skipped unparseable line in section '" + sectionName + "': '" + snippet + "'");
        }

        /// <summary>
        /// Composes a section's <c>&lt;p&gt;</c> override lines into their base line's
        /// expression, as nested IFs on [Period number]. Overrides on dimensioned
        /// lines, on a comma-list base, or without a base line are reported and
        /// ignored; the override lines themselves are dropped from the result.
        /// </summary>
        internal static List<NameAndFormula> ComposePeriodOverrides(List<NameAndFormula> lines, string sectionName, List<string> warnings)
        {
            // A section without any <p> line returns the very list it was given, unchanged.
            bool any = false;
            foreach (NameAndFormula i in lines)
                if (i.HasOverrideWindow) { any = true; break; }
            if (!any) return lines;

            Dictionary<string, List<NameAndFormula>> byName = new Dictionary<string, List<NameAndFormula>>(StringComparer.OrdinalIgnoreCase);
            foreach (NameAndFormula i in lines)
                if (i.HasOverrideWindow)
                {
                    // An override that carries either <a> or <e> is refused outright and never
                    // reaches the composed expression.
                    if (i.ApplicableDimensionNames != null || i.ComboElementNames != null)
                        warnings.Add(LoadWarnings.Error("<p> override ignored on dimensioned line [" + i.Name + "] in '" + sectionName + "'"));
                    else
                    {
                        List<NameAndFormula> list;
                        // Overrides group by name regardless of case, in file order, which is the
                        // order their windows are tested in.
                        if (!byName.TryGetValue(i.Name, out list)) { list = new List<NameAndFormula>(); byName[i.Name] = list; }
                        list.Add(i);
                    }
                }

            List<NameAndFormula> out_ = new List<NameAndFormula>();
            HashSet<string> composed = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (NameAndFormula i in lines)
            {
                // Override lines are never passed on as items in their own right, whether or not
                // they compose.
                if (i.HasOverrideWindow) continue;
                List<NameAndFormula> overrides;
                // Only the first base line of a name takes the overrides; a later line of the same
                // name passes through unchanged.
                if (byName.TryGetValue(i.Name, out overrides) && !composed.Contains(i.Name))
                {
                    composed.Add(i.Name);
                    // The overrides are still counted as used, so a comma-list base draws this
                    // warning and not the no-base warning further down.
                    if (HasTopLevelComma(i.Expression))
                    {
                        // A comma-list base is a list of input values, which a
                        // period window cannot wrap.
                        warnings.Add(LoadWarnings.Error("[" + i.Name + "]: <p> overrides ignored - the base is a comma-list input ('" + sectionName + "')"));
                    }
                    else i.Expression = ComposeNestedIf(i, overrides, sectionName, warnings);
                }
                out_.Add(i);
            }
            // Override names with no base line are reported only after every line has been seen,
            // so a base that comes after its overrides still composes.
            foreach (KeyValuePair<string, List<NameAndFormula>> kv in byName)
                if (!composed.Contains(kv.Key))
                    warnings.Add(LoadWarnings.Error("<p> override(s) for [" + kv.Key + "] have no base definition in '" + sectionName + "'; ignored"));
            return out_;
        }

        private static string ComposeNestedIf(NameAndFormula baseline, List<NameAndFormula> overrides, string sectionName, List<string> warnings)
        {
            List<NameAndFormula> kept = new List<NameAndFormula>();
            foreach (NameAndFormula o in overrides)
            {
                // Overrides beyond the limit are cut off in file order, so the ninth and later
                // windows never reach the overlap test.
                if (kept.Count >= MaxOverridesPerItem)
                {
                    warnings.Add(LoadWarnings.Error("[" + baseline.Name + "]: more than " + MaxOverridesPerItem + " <p> overrides; extras ignored ('" + sectionName + "')"));
                    break;
                }
                bool overlaps = false;
                foreach (NameAndFormula k in kept)
                    if (o.OverrideStart.Value <= k.OverrideEnd.Value && k.OverrideStart.Value <= o.OverrideEnd.Value)
                    {
                        overlaps = true;
                        break;
                    }
                if (overlaps)
                    warnings.Add(LoadWarnings.Error("[" + baseline.Name + "]: overlapping <p> window " + o.OverrideStart + ".." + o.OverrideEnd + " ignored ('" + sectionName + "')"));
                else
                    kept.Add(o);
            }

            string expression = baseline.Expression;
            // The nesting is built from the last window inwards, so the first window in the file
            // is tested first. Windows 3..5 giving A and 7 giving B over a base X give
            // IF(AND([Period number] >= 3, [Period number] <= 5), A, IF([Period number] = 7, B,
            // X)).
            for (int i = kept.Count - 1; i >= 0; i--)
            {
                NameAndFormula o = kept[i];
                // A one-period window is written as an equality test instead of an AND of two
                // bounds.
                string condition = o.OverrideStart.Value == o.OverrideEnd.Value
                    ? "[Period number] = " + o.OverrideStart.Value
                    : "AND([Period number] >= " + o.OverrideStart.Value + ", [Period number] <= " + o.OverrideEnd.Value + ")";
                expression = "IF(" + condition + ", " + o.Expression + ", " + expression + ")";
            }
            return expression;
        }

        /// <summary>True when a formula carries a comma outside strings,
        /// bracketed names and any parentheses: SUMPRODUCT(a, b) nests its
        /// comma, a comma-list input does not.</summary>
        private static bool HasTopLevelComma(string expression)
        {
            if (string.IsNullOrEmpty(expression)) return false;
            int depth = 0; bool inString = false, inName = false;
            foreach (char c in expression)
            {
                // Characters inside a string or a bracketed name are skipped, so "a,b" and [Cost,
                // fixed] contribute no comma.
                if (inString) { if (c == '"') inString = false; continue; }
                if (inName) { if (c == ']') inName = false; continue; }
                switch (c)
                {
                    case '"': inString = true; break;
                    case '[': inName = true; break;
                    case '(': depth++; break;
                    case ')': depth--; break;
                    // The test is depth <= 0 rather than == 0, so a comma after an unbalanced ')'
                    // also counts as top level. For example "1, 2, 3" gives true and
                    // "SUMPRODUCT([a], [b])" gives false.
                    case ',': if (depth <= 0) return true; break;
                }
            }
            return false;
        }

        /// <summary>Applies a subsection's <c>&lt;ax&gt;</c> table-axis declaration: each named dimension must already be registered; the destination group then stores one independent input per element combination.</summary>
        private static void ApplyTableAxis(IProject project, IGroupNode destGroup, ObxSection section, List<string> warnings)
        {
            if (section.AxisDimensionNames == null) return;
            // When repeated <ax> declarations differ, a warning is given but the first declaration
            // is still applied.
            if (section.HasConflictingAxisDeclaration)
                warnings.Add(LoadWarnings.Error("section '" + section.Name + "': repeated <ax> declarations differ; the first wins"));
            // A name without a dot is a whole sheet, which cannot take an axis; only a subsection
            // of a group that allows dimensions across can.
            if (!section.Name.Contains(".") || !destGroup.CanHaveDimensionsAcross)
            {
                warnings.Add(LoadWarnings.Error("section '" + section.Name + "': <ax> is only supported on subsections of the Inputs sheet; declaration ignored"));
                return;
            }
            MMDimensions across = new MMDimensions();
            foreach (string name in section.AxisDimensionNames)
            {
                MMDimension d = null;
                // Dimension names match without regard to case; a single unknown name cancels the
                // whole declaration, leaving the group as it was.
                foreach (MMDimension p in project.Dimensions) if (string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase)) { d = p; break; }
                if (d == null)
                {
                    warnings.Add(LoadWarnings.Error("section '" + section.Name + "': <ax> names undeclared dimension '" + name + "'; declaration ignored"));
                    return;
                }
                across.Add(d);
            }
            // A group given an axis stops running along time, because its columns are now
            // dimension elements.
            destGroup.TimeAxis = TimeAxis.None;
            destGroup.DimensionsAcross = across;
        }

        /// <summary>Registers each declared dimension on the project: numeric element names become numeric dimensions (needed for NUMBERVALUE), date-shaped names become date dimensions, others plain, with any declared treatment (alternatives/segments). Declarations whose name the project already holds are skipped.</summary>
        private static void RegisterDimensionDeclarations(IProject project, List<ObxDimensionDeclaration> declarations, List<string> warnings)
        {
            foreach (ObxDimensionDeclaration decl in declarations)
            {
                // A name the project already holds is skipped silently, so a build never redefines
                // a dimension and the merge path only registers new ones.
                if (project.Dimensions.Contains(decl.Name)) continue;

                string[] elementNamesText = decl.ElementTexts.ToArray();
                MMDimension dimension = ClassifyDimension(decl.Name, elementNamesText);
                // The treatment is set before the elements are validated, so it is applied even to
                // a dimension whose element list then fails.
                ApplyTreatment(dimension, decl, warnings);
                try
                {
                    MMElements elements = MMElements.GetInstanceIfElementsValid(elementNamesText, dimension);
                    dimension.Elements.AddRange(elements.Cast<MMElement>().ToList());
                    // The dimension is added to the project only after its elements validate; an
                    // invalid list leaves no dimension behind.
                    project.Dimensions.Add(dimension);
                }
                catch (CalmetoElementInvalidException ex)
                {
                    warnings.Add(LoadWarnings.Error("dimension '" + decl.Name + "': " + ex.Message));
                }
            }
        }

        private static void ApplyTreatment(MMDimension dim, ObxDimensionDeclaration decl, List<string> warnings)
        {
            if (string.IsNullOrEmpty(decl.TreatmentText)) return;
            // Treatment words match without regard to case; an unknown word leaves the dimension's
            // default treatment in place, and the error says segments.
            if (string.Equals(decl.TreatmentText, "alternatives", StringComparison.OrdinalIgnoreCase))
                dim.AlternativesOrSegments = SubscriptTreatmentType.Alternatives;
            else if (string.Equals(decl.TreatmentText, "segments", StringComparison.OrdinalIgnoreCase))
                dim.AlternativesOrSegments = SubscriptTreatmentType.Segments;
            else
                warnings.Add(LoadWarnings.Error("dimension '" + decl.Name + "': unknown treatment '" + decl.TreatmentText + "'; using segments"));
        }

        /// <summary>Classifies a declared dimension from its element texts: every element numeric becomes a numeric dimension (NUMBERVALUE then resolves over it); every element date-shaped becomes a date dimension; otherwise plain. Mixed text stays plain.</summary>
        private static MMDimension ClassifyDimension(string name, string[] elementTexts)
        {
            bool allNumeric = true;
            bool allDate = true;
            foreach (string elementText in elementTexts)
            {
                // Both tests run on every element, so a list of all numbers that could also read
                // as dates, such as "2020, 2021", is made numeric, since numeric is checked first.
                if (!IsNumericElementText(elementText)) allNumeric = false;
                if (!IsDateElementText(elementText)) allDate = false;
            }
            // An empty element list passes both tests and so becomes numeric.
            if (allNumeric) return new MMDimensionNumeric(name);
            if (allDate) return new MMDimensionDate(name);
            return new MMDimension(name);
        }

        /// <summary>A numeric element name matches the numeric pattern; a range — a "lo:hi" text — is numeric exactly when both ends are.</summary>
        private static bool IsNumericElementText(string text)
        {
            // A range must have exactly two numeric ends, so "1:5" and "-2.5:+3" are numeric,
            // while "1:2:3" and "a:5" are not.
            if (text.IndexOf(':') >= 0)
            {
                string[] ends = text.Split(':');
                return ends.Length == 2 && IsNumericElementText(ends[0]) && IsNumericElementText(ends[1]);
            }
            // The lookahead demands at least one digit, so "1.", ".5" and "-7" match while ".",
            // "+" and "" do not.
            return NumericElementRegex.IsMatch(text);
        }

        private static bool IsDateElementText(string text)
        {
            DateTime dt;
            // The date is read with the current culture, so the same text can classify differently
            // on another machine. Any time of day is refused; because no current date is filled
            // in, a bare time such as "00:00" reads as the earliest date and is refused by the
            // last test.
            return DateTime.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.NoCurrentDateDefault, out dt)
                && dt.Hour == 0 && dt.Minute == 0 && dt.Second == 0 && dt.Millisecond == 0 && dt > DateTime.MinValue;
        }

        /// <summary>Applies the special Time.Parameters keys — DURATION, TIME PERIOD, USE HYBRID TIMELINE, START DATE and the SECONDARY ones — to the time nodes; any other line is an ordinary item placed once the timeline exists.</summary>
        private static void ProcessTimeParameters(List<string> rawLines, IProject project, List<string> warnings)
        {
            // A build reads these keys case-sensitively and applies each one as it is met, with no
            // range checks, unlike MergeTimeParameters.
            ITimeNode primary = project.TimeNode(TimeAxis.Primary);
            List<NameAndFormula> userItems = new List<NameAndFormula>();
            foreach (string raw in rawLines)
            {
                NameAndFormula item = ObxMarkup.ParseNameAndFormula(raw);
                if (item == null)
                {
                    warnings.Add(SkipWarning("Time.Parameters", raw));
                }
                else if (string.Equals(item.Name, "DURATION", StringComparison.Ordinal))
                {
                    int periods;
                    // A DURATION that does not parse as an integer leaves the period count as it
                    // was.
                    if (int.TryParse(item.Expression, out periods)) primary.NumberOfPeriods = periods;
                }
                else if (string.Equals(item.Name, "TIME PERIOD", StringComparison.Ordinal))
                {
                    timeStep step;
                    if (Enum.TryParse(item.Expression, out step))
                    {
                        // Steps ordered after Year are refused here; a value that is not a step
                        // name at all leaves the step unchanged.
                        if (step > timeStep.Year)
                            warnings.Add(LoadWarnings.Error("[TIME PERIOD] '" + item.Expression + "' is not a plain cadence; use Week/Month/Quarter/SemiAnnual/Year (+ [USE HYBRID TIMELINE] for a mid-model cadence change)"));
                        else
                            primary.TimeStep = step;
                    }
                }
                else if (string.Equals(item.Name, "USE HYBRID TIMELINE", StringComparison.Ordinal))
                {
                    int flag;
                    if (int.TryParse(item.Expression, out flag)) project.UseHybridTimeline = flag != 0;
                }
                else if (string.Equals(item.Name, "START DATE", StringComparison.Ordinal))
                {
                    double serial;
                    // The serial must fall inside the open range shown; anything else keeps the
                    // previous start and is reported as an error.
                    if (double.TryParse(item.Expression, NumberStyles.Float, CultureInfo.InvariantCulture, out serial) && serial > 0 && serial < 2958466)
                        primary.StartDate = DateTime.FromOADate(serial);
                    else
                        warnings.Add(LoadWarnings.Error("[START DATE] ignored: '" + item.Expression + "' is not an Excel date serial"));
                }
                else if (item.Name.StartsWith("SECONDARY ", StringComparison.Ordinal))
                {
                    // The first SECONDARY key creates the secondary time node, starting on the
                    // primary's start date as it stands at that moment.
                    ITimeNode secondary = project.TimeNode(TimeAxis.Secondary);
                    if (secondary == null)
                    {
                        secondary = project.NodeFactory.TimeNode();
                        secondary.StartDate = primary.StartDate;
                        secondary.Axis = TimeAxis.Secondary;
                        project.Nodes.Add(secondary);
                    }
                    string key = item.Name.Substring("SECONDARY ".Length);
                    if (string.Equals(key, "DURATION", StringComparison.Ordinal))
                    {
                        int periods;
                        if (int.TryParse(item.Expression, out periods)) secondary.NumberOfPeriods = periods;
                    }
                    else
                    {
                        timeStep step;
                        // Only DURATION and TIME PERIOD are read under SECONDARY; any other
                        // secondary key is passed over without a warning.
                        if (string.Equals(key, "TIME PERIOD", StringComparison.Ordinal) && Enum.TryParse(item.Expression, out step))
                            secondary.TimeStep = step;
                    }
                }
                else
                {
                    userItems.Add(item);
                }
            }
            // User items are placed only after every timeline key has been applied, so each lands
            // against the final timeline.
            ApplyTimeParametersUserItems(project, userItems, warnings);
            ITimeNode secondaryTimeline = project.TimeNode(TimeAxis.Secondary);
            // The secondary start is synchronised again at the end, because a START DATE line that
            // came after the SECONDARY lines changed the primary only.
            if (secondaryTimeline != null) secondaryTimeline.StartDate = primary.StartDate;
        }

        /// <summary>The period lengths an edit may set under [TIME PERIOD].</summary>
        private static readonly timeStep[] EditableTimeSteps =
        {
            timeStep.Week, timeStep.Month, timeStep.Quarter, timeStep.SemiAnnual, timeStep.Year
        };

        /// <summary>The items a build or edit seeds itself; a Time.Parameters line
        /// naming one is skipped rather than added a second time.</summary>
        private static readonly StandardNameEnum[] SeededStandardTimeNames =
        {
            StandardNameEnum.StartDate, StandardNameEnum.PeriodNumber, StandardNameEnum.MonthsPerPeriod,
            StandardNameEnum.ModelPeriodStart, StandardNameEnum.ModelPeriodEnd
        };

        /// <summary>The items a timeline change rewrites: each carries the
        /// previous timeline's period length or start date.</summary>
        private static readonly StandardNameEnum[] TimelineItems =
        {
            StandardNameEnum.PeriodNumber, StandardNameEnum.MonthsPerPeriod,
            StandardNameEnum.ModelPeriodStart, StandardNameEnum.ModelPeriodEnd
        };

        /// <summary>The characters Calmeto rejects in a sheet name.</summary>
        private static readonly char[] CharactersNotInASheetName = { '/', '\\', '*', '?', ':', '[', ']' };

        /// <summary>The timeline as it was before an edit changed it.</summary>
        private sealed class TimelineChange
        {
            /// <summary>
            /// These record the timeline before the edit, so FinishTimelineChange can tell whether
            /// period length or start date moved.
            /// </summary>
            public int Periods;
            public timeStep Step;
            public DateTime Start;
        }

        /// <summary>
        /// Applies the timeline an edit's Time.Parameters describes, returning the
        /// timeline it replaced, or null when nothing moves or a line is at fault.
        /// </summary>
        private static TimelineChange MergeTimeParameters(IProject project, List<string> rawLines, List<string> warnings)
        {
            ITimeNode primary = project.TimeNode(TimeAxis.Primary);
            // With no primary timeline the edit fails as an error instead of creating one.
            if (primary == null) { warnings.Add(LoadWarnings.Error("the model has no timeline to change")); return null; }
            // A model with a second axis or a hybrid timeline is refused before any line is read,
            // whatever the lines ask for.
            if (project.TimeNode(TimeAxis.Secondary) != null || project.UseHybridTimeline)
            {
                warnings.Add(LoadWarnings.Error("the timeline: this model has a second time axis or a hybrid timeline; changing it is not supported by edit_model (Calmeto needs its screen open to rebuild the flags these use)"));
                return null;
            }

            int? periods = null;
            timeStep? step = null;
            DateTime? start = null;
            int faults = 0;
            // Every line is checked before anything is applied, so a single faulty line leaves the
            // timeline exactly as it was.
            foreach (string raw in rawLines)
            {
                NameAndFormula item = ObxMarkup.ParseNameAndFormula(raw);
                if (item == null) { warnings.Add(SkipWarning("Time.Parameters", raw)); faults++; continue; }
                string value = (item.Expression ?? string.Empty).Trim();
                if (string.Equals(item.Name, "DURATION", StringComparison.OrdinalIgnoreCase))
                {
                    int parsed;
                    // Numbers are read with the invariant culture and must be whole, from 2 to
                    // 16000 inclusive; "12.0" and "1" are both refused.
                    if (int.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out parsed) && parsed >= 2 && parsed <= 16000) periods = parsed;
                    else { warnings.Add(LoadWarnings.Error("[DURATION] '" + value + "': the number of periods must be a whole number from 2 to 16000")); faults++; }
                }
                else if (string.Equals(item.Name, "TIME PERIOD", StringComparison.OrdinalIgnoreCase))
                {
                    timeStep parsed;
                    // The step name is read without regard to case but must be one of the editable
                    // steps, so Day, Hour and Minute are refused in an edit.
                    if (Enum.TryParse(value, true, out parsed) && Array.IndexOf(EditableTimeSteps, parsed) >= 0) step = parsed;
                    else { warnings.Add(LoadWarnings.Error("[TIME PERIOD] '" + value + "': the period length must be one of " + string.Join(", ", EditableTimeSteps))); faults++; }
                }
                else if (string.Equals(item.Name, "START DATE", StringComparison.OrdinalIgnoreCase))
                {
                    double serial;
                    // The start is cut to whole days, so a fractional serial lands on midnight of
                    // its day.
                    if (double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out serial) && serial > 0 && serial < 2958466) start = DateTime.FromOADate(serial).Date;
                    else { warnings.Add(LoadWarnings.Error("[START DATE] '" + value + "' is not an Excel date serial (e.g. 45292 for 1 January 2024)")); faults++; }
                }
                else if (item.Name.StartsWith("SECONDARY ", StringComparison.OrdinalIgnoreCase) || string.Equals(item.Name, "USE HYBRID TIMELINE", StringComparison.OrdinalIgnoreCase))
                {
                    warnings.Add(LoadWarnings.Error("[" + item.Name + "]: adding a second time axis or a hybrid timeline is not supported by edit_model"));
                    faults++;
                }
                else
                {
                    warnings.Add(LoadWarnings.Error("[" + item.Name + "]: only DURATION, TIME PERIOD and START DATE belong under Time.Parameters in an edit; put items in their own section"));
                    faults++;
                }
            }
            // Every fault has already been reported, so the caller sees all of them at once rather
            // than one per attempt.
            if (faults > 0) return null;

            timeStep newStep = step ?? primary.TimeStep;
            int newPeriods = periods ?? primary.NumberOfPeriods;
            // Values the edit leaves out keep the current timeline's values.
            DateTime newStart = (start ?? primary.StartDate).Date;
            // A monthly or coarser timeline starts on the first of a month.
            if ((step != null || start != null) && newStep >= timeStep.Month && newStart.Day != 1)
            {
                DateTime first = new DateTime(newStart.Year, newStart.Month, 1);
                warnings.Add("the timeline: a " + newStep + " model starts on the first of a month, so the start date " + newStart.ToString("d MMMM yyyy", CultureInfo.InvariantCulture) + " was moved to " + first.ToString("d MMMM yyyy", CultureInfo.InvariantCulture));
                newStart = first;
            }
            // An edit that changes nothing returns null, so no reseed, report realignment or
            // series warning follows.
            if (newStep == primary.TimeStep && newPeriods == primary.NumberOfPeriods && newStart == primary.StartDate.Date) return null;
            // The old values are taken before the time node is changed.
            TimelineChange change = new TimelineChange { Periods = primary.NumberOfPeriods, Step = primary.TimeStep, Start = primary.StartDate.Date };
            primary.TimeStep = newStep;
            primary.NumberOfPeriods = newPeriods;
            primary.StartDate = newStart;
            return change;
        }

        /// <summary>
        /// The rest of a timeline change, once the sections have merged: the
        /// standard time items are rewritten to the new timeline, with a warning
        /// for any the edit restated; report time bases follow the timeline; and
        /// series inputs are checked against it, since Calmeto does not resize them.
        /// </summary>
        private static void FinishTimelineChange(IProject project, TimelineChange change, RestateContext restate, List<string> warnings)
        {
            ITimeNode primary = project.TimeNode(TimeAxis.Primary);
            // The equations the edit gave to timeline items are saved before the reseed, so an
            // overwritten one can be reported with its replacement.
            Dictionary<IEquationNode, string> restated = restate.Started.Where(n => n.IsStandardNode && TimelineItems.Contains(n.StandardName)).ToDictionary(n => n, n => n.EquationOBXInternal);

            // Refresh rewrites each seeded equation that has a definite one, so the edit's own
            // statements of these items are replaced by the timeline's.
            SeedStandardTimeItems(project, warnings, refresh: true);
            foreach (KeyValuePair<IEquationNode, string> pair in restated.Where(p => !string.Equals(p.Key.EquationOBXInternal, p.Value, StringComparison.Ordinal)))
                warnings.Add("[" + pair.Key.Name + "] follows the timeline, so the value the changes gave it was replaced by " + pair.Key.EquationOBXInternal + "; change the timeline under Time.Parameters instead");

            AlignReportTimeBases(project, primary);
            // A change of period length or start date keeps every series input's
            // stored values, each now falling in a different period.
            WarnAboutSeries(project, primary.NumberOfPeriods, reinterpreted: primary.TimeStep != change.Step || primary.StartDate.Date != change.Start, warnings);
        }

        /// <summary>
        /// Brings every report's time step into line with the primary timeline:
        /// finer than monthly, each report takes the timeline's step; an annual
        /// timeline makes the reports annual on its year-end basis; otherwise a
        /// report finer than the timeline is raised to it.
        /// </summary>
        private static void AlignReportTimeBases(IProject project, ITimeNode primary)
        {
            timeStep step = primary.TimeStep;
            foreach (IReport report in project.Reports)
            {
                // On a timeline finer than monthly every report takes the timeline's step exactly,
                // with the change-all message suppressed and its previous setting restored
                // afterwards.
                if (primary.IsMoreGranularThanMonthly)
                {
                    bool suppress = report.SuppressChangeAllMessage;
                    report.SuppressChangeAllMessage = true;
                    try { report.TimeStep = step; }
                    finally { report.SuppressChangeAllMessage = suppress; }
                    continue;
                }
                // Initialising is held for each report while its step and year-end are set, and
                // released in the finally block even if a setter throws.
                report.Initialising = true;
                try
                {
                    if (step == timeStep.Year)
                    {
                        // An annual report follows the timeline's year-end basis
                        // when it has one; otherwise a report becoming annual is
                        // put on a financial-year basis.
                        if (primary.YearEndBasis != PeriodEndBasis.CalendarYearEnd)
                        {
                            report.YearEndBasis = primary.YearEndBasis;
                            report.YearEndMonth = primary.YearEndMonth;
                        }
                        else if (report.TimeStep != timeStep.Year) report.YearEndBasis = PeriodEndBasis.FinancialYearEnd;
                        report.TimeStep = timeStep.Year;
                    }
                    else if (report.TimeStep < step) report.TimeStep = step;
                }
                finally { report.Initialising = false; }
            }
        }

        private static void WarnAboutSeries(IProject project, int periods, bool reinterpreted, List<string> warnings)
        {
            List<string> stale = new List<string>();
            int holders = 0;
            foreach (IEquationNode node in project.EquationNodes())
            {
                // Only non-constant inputs holding stored values count as series; constants and
                // calculations are not checked.
                if (!node.IsInput || node.IsConstant || !node.HasMultipleInputValues()) continue;
                List<MMElements> combinations = new List<MMElements> { new MMElements() };
                if (node.HasDimensions) combinations.AddRange(node.Dimensions.AllCombinations());
                // Each distinct length is counted once per item, so an item whose combinations
                // hold 12 and 24 values is listed as "name (12/24)".
                List<int> counts = combinations.Where(c => node.HasMultipleInputValues(c)).Select(c => (object[])node.GetMultipleInputValues(c)).Where(v => v != null).Select(v => v.Length).Distinct().ToList();
                if (counts.Count == 0) continue;
                holders++;
                // An item is stale when any of its stored lengths differs from the period count,
                // even if another combination fits.
                if (counts.Any(n => n != periods)) stale.Add(node.Name + " (" + string.Join("/", counts) + ")");
            }
            if (stale.Count > 0)
                warnings.Add("the timeline now has " + periods + " periods, but " + stale.Count + " series input(s) hold a different number of values, which Calmeto does not resize: "
                    + string.Join(", ", stale.Take(20)) + (stale.Count > 20 ? ", and " + (stale.Count - 20) + " more" : "")
                    + ". The workbook leaves periods without a value blank and ignores values past the last period; restate these inputs to fit");
            // This warning counts every series input, whether or not its length still fits.
            if (reinterpreted && holders > 0)
                warnings.Add("the timeline's period length or start date changed: the " + holders + " series input(s) keep their values in period order, so each value now falls in a different period of time");
        }

        /// <summary>
        /// The [Time.Parameters] items that are neither the special timeline
        /// keys nor one Calmeto seeds itself, placed once the timeline exists
        /// so each lands in the right group.
        /// </summary>
        private static void ApplyTimeParametersUserItems(IProject project, List<NameAndFormula> userItems, List<string> warnings)
        {
            if (userItems.Count == 0) return;
            // Items under Time.Parameters have no section of their own, so they go to the factors
            // group, or to the unallocated group where there is none.
            IGroupNode fallback = project.FactorsGroup ?? project.UnallocatedGroup;
            HashSet<string> autoSeeded = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (StandardNameEnum standardName in SeededStandardTimeNames)
                autoSeeded.Add(StandardNodeNames.StandardNameForNode(standardName));
            List<NameAndFormula> toApply = new List<NameAndFormula>();
            foreach (NameAndFormula item in userItems)
            {
                // Names are trimmed and matched without regard to case against the standard names
                // seeded later, so a line restating one is dropped without a warning.
                if (autoSeeded.Contains(item.Name.Trim())) continue; // seeded with the standard time items
                IEquationNode existing = project.FindEqnNodeByName(item.Name, false);
                // An existing item that is not a placeholder is kept as it is and the line is
                // passed over silently; only missing items and placeholders are written.
                if (existing != null && !existing.IsPlaceholder) continue;
                toApply.Add(item);
            }
            // Overrides are composed over the lines that remain, so an override whose base line
            // was dropped above is reported as having no base.
            foreach (NameAndFormula item in ComposePeriodOverrides(toApply, "Time.Parameters", warnings))
                ApplyFormulaLine(project, fallback, item, warnings);
        }

        /// <summary>Resolves / creates a group chain by its dotted name: the first element is a top-level group, each next a child.</summary>
        private static IGroupNode GetOrMakeGroupOfFullyQualifiedName(string groupFullyQualifiedName, IProject project, int tlgIndex, Dictionary<string, IGroupNode> groupCache)
        {
            IGroupNode cached;
            // The cache is keyed by the full dotted name with ordinal comparison, so names
            // differing only in case become separate groups.
            if (groupCache.TryGetValue(groupFullyQualifiedName, out cached)) return cached;

            IGroupNode destGroup = null;
            // "Inputs.Costs.Staff" resolves to the top-level group Inputs, its child Costs, and
            // Costs's child Staff, creating whichever levels are missing.
            string[] groupPath = groupFullyQualifiedName.Split('.');
            // Group names match case-sensitively at every level, the same as the cache key.
            IGroupNode topLevelGroup = project.TopLevelGroups.FirstOrDefault(g => g.Name == groupPath[0]);
            if (topLevelGroup == null)
            {
                topLevelGroup = project.NodeFactory.GroupNode(project);
                topLevelGroup.Name = groupPath[0];
                // The new top-level group is inserted at the caller's index, so the caller must
                // advance the index whenever a group is actually made.
                project.TopLevelNodes.Insert(tlgIndex, topLevelGroup);
            }
            destGroup = topLevelGroup;

            for (int level = 1; level < groupPath.Length; level++)
            {
                IGroupNode subGroup = destGroup.Children.OfType<IGroupNode>().FirstOrDefault(x => x.Name == groupPath[level]);
                if (subGroup == null)
                {
                    subGroup = project.NodeFactory.GroupNode(project);
                    subGroup.Name = groupPath[level];
                    subGroup.MoveToGroup(destGroup);
                }
                destGroup = subGroup;
            }

            if (destGroup != null) groupCache[groupFullyQualifiedName] = destGroup;
            return destGroup;
        }

        private static void ApplyFormulaLine(IProject project, IGroupNode section, NameAndFormula item,
                                             List<string> warnings, RestateContext restate = null)
        {
            // Items are found by name without a group, so an item already elsewhere in the model
            // is restated or moved rather than duplicated.
            IEquationNode existing = project.FindEqnNodeByName(item.Name, false);
            IEquationNode tnode = existing;

            IEquationNode stubOpening = null;
            if (existing != null && restate != null)
            {
                // In an edit, every existing item is restated in place; a failed preparation drops
                // the line and leaves the node untouched.
                if (!PrepareRestatement(existing, item, restate, warnings)) return;
            }
            else if (existing != null)
            {
                // In a build, an existing item is only written over when it is an input, a
                // placeholder, or an empty item in a header group; anything else is just moved to
                // this section.
                bool isEligiblePlaceholder = existing.IsInput || existing.IsPlaceholder || (existing.Group != null && existing.Group.IsHeaderGroup && string.IsNullOrEmpty(existing.EquationOBXInternal));
                // A stock auto-created for a named opening whose item never
                // arrived stands in when the file supplies that item: it is built
                // on rather than merely moved, and its untouched opening is noted
                // so it can be removed once nothing uses it.
                bool stub = IsAutoCreatedBalanceStub(existing);
                if (stub) stubOpening = UntouchedStubOpening(project, (IStockNode)existing);
                // Balances already on a report, and report totals, are always moved instead of
                // rewritten in a build, whatever their eligibility.
                if (!stub && (existing.IsBalance && existing.IsReportLineItem || existing.IsSumOfAbove || !isEligiblePlaceholder))
                {
                    existing.MoveToGroup(section);
                    return;
                }
            }

            // The test is a plain substring test, so BEG() anywhere in the text, even inside
            // quotes, makes the item a balance.
            if (item.Expression.Contains("BEG()"))
            {
                // BEG() makes the item a balance; an existing flow needs surgery.
                if (tnode == null)
                {
                    tnode = project.AddNewBalance();
                    tnode.MoveToGroup(section);
                    tnode.Name = item.Name;
                }
                else if (!(tnode is IStockNode))
                {
                    tnode = BalanceSurgery(project, tnode);
                    // A build always moves the new balance into the section; an edit moves it only
                    // when it landed elsewhere.
                    if (restate == null || tnode.Group != section) tnode.MoveToGroup(section);
                }
                else if (restate != null && tnode.Group != section)
                {
                    ((IStockNode)tnode).MoveToGroup(section, true);
                }

                // Units are applied after the surgery, because the surgery builds a new node and
                // copies the old units onto it.
                ApplyUnits(tnode, item, restate);
                ApplyExpressionOrCombo(project, tnode, item, warnings, strict: restate != null);
            }
            else
            {
                if (tnode == null)
                {
                    tnode = project.AddNewVariable();
                    tnode.MoveToGroup(section);
                    tnode.Name = item.Name;
                }
                // Balance->Flow surgery.
                if (tnode is IStockNode)
                    tnode = ChangeToFlowSurgery(project, tnode);
                ApplyUnits(tnode, item, restate);
                // `existing` was checked above: an eligible restatement already
                // sits in the right place.
                if (restate == null || tnode.Group != section) tnode.MoveToGroup(section);

                ApplyExpressionOrCombo(project, tnode, item, warnings, strict: restate != null);
            }

            // The stub's opening is removed only after the new expression is applied, since only
            // then is it known whether anything still depends on it.
            RemoveOrphanedStubOpening(project, tnode, stubOpening);

            // The line's own spelling of the name wins, surgery or not.
            tnode.Name = item.Name;

            if (restate != null)
            {
                // Nodes made fresh in an edit are recorded too, so a second plain line for the
                // same name is refused as a repeat.
                restate.Started.Add(tnode);
                // 'constant' only affects an item that holds data rather than a
                // formula; on a calculation it is reported and ignored.
                if (item.IsConstant && !tnode.IsPlaceholder && !tnode.IsInput && !IsLiteral(item.Expression))
                    warnings.Add("'" + item.Name + "': 'constant' is ignored on a calculation; Calmeto works out whether a formula is constant from what it uses");
            }

            // An item holding data rather than a formula takes the line's
            // 'constant' flag, set with updates paused.
            bool materialised = tnode.IsPlaceholder || tnode.IsInput
                || restate != null && IsLiteral(item.Expression);
            if (materialised && tnode.IsConstant != item.IsConstant)
            {
                // The previous pause setting is restored in the finally block.
                bool pauseUpdates = UIGlobals.PauseUpdates;
                UIGlobals.PauseUpdates = true;
                try { tnode.IsConstant = item.IsConstant; }
                finally { UIGlobals.PauseUpdates = pauseUpdates; }
            }
        }

        /// <summary>True for a stock auto-created for a named opening: its equation is exactly IF([item]=0 or 1, [its standard opening name], BEG()).</summary>
        private static bool IsAutoCreatedBalanceStub(IEquationNode node)
        {
            IStockNode stock = node as IStockNode;
            if (stock == null) return false;
            // Whitespace is removed from both the equation and the opening name before matching,
            // so extra spacing does not hide a stub.
            string equation = Regex.Replace(stock.EquationOBXInternal ?? "", @"\s+", "");
            string standard = Regex.Replace(stock.StandardOpeningName(), @"\s+", "");
            // The match is anchored at both ends and allows only 0 or 1 after the first bracketed
            // name, so any further change to the stub's formula stops it counting as a stub.
            return Regex.IsMatch(equation, @"^IF\(\[[^\]]+\]=[01],\[" + Regex.Escape(standard) + @"\],BEG\(\)\)$");
        }

        /// <summary>The stub's opening, when it is still an untouched placeholder opening balance holding "0"; otherwise null.</summary>
        private static IEquationNode UntouchedStubOpening(IProject project, IStockNode stub)
        {
            IEquationNode opening = project.FindEqnNodeByName(stub.StandardOpeningName(), false);
            // The opening counts only while it is still a placeholder opening balance whose
            // equation is exactly "0" after trimming.
            if (opening == null || !opening.IsPlaceholder || !opening.IsOpeningBalance) return null;
            if (!string.Equals((opening.EquationOBXInternal ?? "").Trim(), "0", StringComparison.Ordinal)) return null;
            return opening;
        }

        /// <summary>Removes a replaced stub's untouched opening once nothing
        /// depends on it.</summary>
        private static void RemoveOrphanedStubOpening(IProject project, IEquationNode updatedNode, IEquationNode stubOpening)
        {
            // An opening that anything still uses is kept, so the new formula may go on referring
            // to it.
            if (stubOpening == null || stubOpening.HasDependents) return;
            IStockNode owner = updatedNode as IStockNode;
            // The stock's link to the opening is cleared first, so it never points at a removed
            // node.
            if (owner != null && owner.InitialOpeningVariable == stubOpening) owner.InitialOpeningVariable = null;
            project.RemoveNode(stubOpening, true, false);
        }

        /// <summary>Flow->Balance: builds a balance in the item's place, removes the item, and moves its name, units and report lines across.</summary>
        private static IStockNode BalanceSurgery(IProject project, IEquationNode tnode)
        {
            string nodeName = tnode.Name;
            IGroupNode parent = tnode.Group;

            // The balance is created from the old node before that node is removed, so it can take
            // the old node's place.
            IStockNode tnodeNew = project.AddNewBalance(tnode);
            project.RemoveNode(tnode, true, false);
            tnodeNew.Name = nodeName;
            // Units and report lines are read from the removed node, which remains readable as a
            // plain object.
            tnodeNew.Units = tnode.Units;
            // The report lines are copied before being repointed, then cleared from the old node,
            // so the same line is never held by both nodes.
            foreach (FenbeRo.IReportLine tReportLine in new List<FenbeRo.IReportLine>(tnode.ReportLines))
                tReportLine.AssociatedSchematicNode = tnodeNew;
            tnode.ReportLines.Clear();
            // The balance is moved back only when it did not already land in the old node's group.
            if (parent != null && tnodeNew.Group != parent)
                tnodeNew.MoveToGroup(parent, true);
            return tnodeNew;
        }

        private static IEquationNode ChangeToFlowSurgery(IProject project, IEquationNode tnode)
        {
            // The report lines, name, group and equation are all taken before the node is removed,
            // since the new variable is built from them afterwards.
            List<FenbeRo.IReportLine> oldReportLines = new List<FenbeRo.IReportLine>(tnode.ReportLines);
            string nodeName = tnode.Name;
            IGroupNode parent = tnode.Group;
            string equation = tnode.EquationOBXInternal;

            project.RemoveNode(tnode, true, false);
            IEquationNode tnodeNew = project.AddNewVariable();
            tnodeNew.Name = nodeName;
            tnodeNew.EquationOBXInternal = equation;
            tnodeNew.Units = tnode.Units;
            foreach (FenbeRo.IReportLine tReportLine in oldReportLines)
                tReportLine.AssociatedSchematicNode = tnodeNew;
            if (parent != null) tnodeNew.MoveToGroup(parent);
            return tnodeNew;
        }

        private static void ApplyExpressionOrCombo(IProject project, IEquationNode node, NameAndFormula item, List<string> warnings, bool strict = false)
        {
            if (item.ApplicableDimensionNames != null)
            {
                ApplyDimensionedComboLine(project, node, item, warnings, strict);
                return;
            }
            UpdateNodeWithFormulaValueOrComment(node, item.Expression, warnings, strict);
        }

        /// <summary>Resolves an item's applicable dimensions and, when combo elements are present, stores the line's values under that element combination.</summary>
        private static void ApplyDimensionedComboLine(IProject project, IEquationNode node, NameAndFormula item, List<string> warnings, bool strict = false)
        {
            // An <a> with no names is refused before any dimension is resolved, so the node is
            // left untouched.
            if (item.ApplicableDimensionNames.Count == 0)
            {
                warnings.Add(LoadWarnings.Error("input '" + item.Name + "': <a> tag present but empty; line skipped"));
                return;
            }
            if (item.ComboElementNames == null)
            {
                // No <e>: declare the dimensions and apply the expression as it stands.
                if (ResolveAndAssignDimensions(project, node, item, warnings) == null) return;
                UpdateNodeWithFormulaValueOrComment(node, item.Expression, warnings, strict);
                return;
            }
            // <a> and <e> pair up by position, so the first element belongs to the first dimension
            // and so on; a count mismatch drops the line.
            if (item.ApplicableDimensionNames.Count != item.ComboElementNames.Count)
            {
                warnings.Add(LoadWarnings.Error("input '" + item.Name + "': <a> has " + item.ApplicableDimensionNames.Count + " dimension(s) but <e> has " + item.ComboElementNames.Count + " element(s); line skipped"));
                return;
            }

            List<MMDimension> dimList = ResolveAndAssignDimensions(project, node, item, warnings);
            if (dimList == null) return;

            MMElements comboElements = new MMElements();
            for (int cx = 0; cx < dimList.Count; cx++)
            {
                MMDimension d = dimList[cx];
                string elemName = item.ComboElementNames[cx];
                // Element names are looked up in each dimension as it now stands, after any merge
                // of <d> declarations.
                if (!d.Elements.Contains(elemName))
                {
                    warnings.Add(LoadWarnings.Error("input '" + item.Name + "': unknown element '" + elemName + "' in dimension '" + d.Name + "'; line skipped"));
                    return;
                }
                comboElements.Add(d.Elements[elemName]);
            }

            // The line's comma-separated values are stored under the combination;
            // a node holding no values yet first gets an empty store.
            string[] valueStrings = item.Expression.Split(',');
            object[] values = new object[valueStrings.Length];
            for (int cx = 0; cx < valueStrings.Length; cx++) values[cx] = valueStrings[cx].Trim();
            try
            {
                if (!node.HasMultipleInputValues())
                {
                    // In a build, a node that already has an equation keeps its store; in an edit
                    // the store is always replaced before the first combination goes in.
                    if (strict || string.IsNullOrEmpty(node.EquationOBXInternal)) ClearStrandedValues(node);
                }
                node.AddMultipleInputValues(comboElements, values);
            }
            catch (Exception ex)
            {
                // Any failure to store is turned into an error on the line rather than aborting
                // the build or the edit.
                warnings.Add(LoadWarnings.Error("input '" + item.Name + "': failed to apply values for the given combo: " + ex.Message));
            }
        }

        /// <summary>Resolves an item's <c>&lt;a&gt;</c> dimensions and declares them on the node, checking (when the node already has dimensions) that the declaration does not conflict with what is already there.</summary>
        private static List<MMDimension> ResolveAndAssignDimensions(IProject project, IEquationNode node, NameAndFormula item, List<string> warnings)
        {
            List<MMDimension> dimList = new List<MMDimension>();
            foreach (string dimName in item.ApplicableDimensionNames)
            {
                // Dimension names are looked up in the project, and an unknown name skips the
                // whole line before anything on the node changes.
                MMDimension d = project.Dimensions[dimName];
                if (d == null)
                {
                    warnings.Add(LoadWarnings.Error("input '" + item.Name + "': unknown dimension '" + dimName + "'; line skipped"));
                    return null;
                }
                dimList.Add(d);
            }

            if (node.HasDimensions)
            {
                HashSet<string> has = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                for (int i = 0; i < node.Dimensions.Count; i++) has.Add(node.Dimensions[i].Name);
                HashSet<string> want = new HashSet<string>(item.ApplicableDimensionNames, StringComparer.OrdinalIgnoreCase);
                // Existing dimensions must match the <a> list as a case-insensitive set, so a
                // later combination line cannot add or drop a dimension.
                if (!has.SetEquals(want))
                {
                    warnings.Add(LoadWarnings.Error("input '" + item.Name + "': <a> dimension list is inconsistent with previously-assigned dimensions on this node; line skipped"));
                    return null;
                }
            }
            else
            {
                // A node with no dimensions gets a fresh list, so it never shares a list object
                // with another node.
                node.Dimensions = new MMDimensions();
            }

            // Dimensions already present are not added again, so repeated combination lines leave
            // the list as it is.
            foreach (MMDimension d in dimList)
                if (!node.Dimensions.Contains(d.Name)) node.Dimensions.Add(d);
            return dimList;
        }

        /// <summary>Sets the node's equation, or its values, or falls back to a node comment holding the raw expression.</summary>
        private static void UpdateNodeWithFormulaValueOrComment(IEquationNode nodeToUpdate, string expression, List<string> warnings, bool strict = false)
        {
            // The expression is trimmed before every test below, so surrounding spaces never
            // decide which path is taken.
            expression = expression.Trim();
            // A blank in an edit clears the formula; a blank in a build falls through to the tests
            // below.
            if (strict && expression.Length == 0)
            {
                // A blank restatement clears the formula.
                if (!string.IsNullOrEmpty(nodeToUpdate.EquationOBXInternal)) nodeToUpdate.EquationLocal = string.Empty;
                return;
            }
            // This exact text is matched with ordinal comparison; only the placeholder an older
            // export wrote takes this path.
            if (string.Equals(expression, "2D array of values", StringComparison.Ordinal))
            {
                // A line written by an older export: the values are not in the
                // file, so it is only reported.
                warnings.Add("input '" + nodeToUpdate.Name + "': this line is a legacy export placeholder ('2D array of values') — the per-element values are unrecoverable from this file; re-export the model from a current Calmeto build (which writes per-combination <a>/<e> lines)");
                return;
            }
            if (NativeParser.IsValidOBXFormula(expression))
            {
                // A percent input given a plain number is stored as a fraction, so "5" becomes
                // 0.05; a formula that is not a bare number is stored unchanged.
                if (nodeToUpdate.HasUnits && nodeToUpdate.Units.IsPercent && (nodeToUpdate.IsInput || nodeToUpdate.IsPlaceholder))
                {
                    double d;
                    // The number is read and written with the invariant culture, so the decimal
                    // separator is always a dot, whatever the machine's settings.
                    if (double.TryParse(expression, NumberStyles.Float, CultureInfo.InvariantCulture, out d)) { nodeToUpdate.EquationLocal = (d / 100.0).ToString(CultureInfo.InvariantCulture); return; }
                    nodeToUpdate.EquationLocal = expression;
                    return;
                }
                nodeToUpdate.EquationLocal = expression;
                return;
            }

            // Braces around a list of values are dropped.
            string stripped = ("{" + expression + "}").Trim().Trim('{', '}');
            // In an edit, leftover brackets mean a formula that failed to parse, so it is refused
            // rather than stored as values.
            if (strict && stripped.IndexOfAny(new[] { '[', ']' }) >= 0)
            {
                warnings.Add(LoadWarnings.Error("'" + nodeToUpdate.Name + "': '" + expression + "' is not a formula Calmeto can read"));
                return;
            }
            // A semicolon separates rows: "1,2;3,4" becomes the two rows [1,2] and [3,4].
            if (stripped.IndexOf(';') >= 0)
            {
                string[] rowStrings = stripped.Split(';');
                string[][] grid = new string[rowStrings.Length][];
                for (int r = 0; r < rowStrings.Length; r++)
                {
                    grid[r] = rowStrings[r].Split(',');
                    for (int c = 0; c < grid[r].Length; c++) grid[r][c] = grid[r][c].Trim();
                }
                if (ApplyTwoDimensionalInputs(nodeToUpdate, grid)) return;
                warnings.Add(LoadWarnings.Error("input '" + nodeToUpdate.Name + "': 2-D array literal could not be applied (the item must already carry exactly 2 dimensions, e.g. from <d> declarations and <a>/<e> lines)" + (strict ? "" : "; stored as a comment")));
                // A build keeps the unused text as the node's comment, so nothing is lost
                // silently; an edit reports an error instead.
                if (!strict) nodeToUpdate.Comment = expression;
                return;
            }
            string[] values = stripped.Split(',');
            if (ApplyMultipleInputs(nodeToUpdate, values)) return;
            if (strict)
            {
                warnings.Add(LoadWarnings.Error("'" + nodeToUpdate.Name + "': '" + expression + "' is neither a formula Calmeto can read nor a list of values"));
                return;
            }
            // In a build, text that is neither formula nor values is kept as a comment rather than
            // discarded.
            nodeToUpdate.Comment = expression;
        }

        /// <summary>Distributes a 2-D literal across the node's existing 2-dimensional declaration: rows align with dim 0, columns with dim 1.</summary>
        private static bool ApplyTwoDimensionalInputs(IEquationNode node, string[][] grid)
        {
            // Only a node with exactly two dimensions takes a grid; anything else leaves the node
            // as it was and returns false.
            if (!node.HasDimensions || node.Dimensions.Count != 2) return false;
            try
            {
                MMDimension d0 = node.Dimensions[0];
                MMDimension d1 = node.Dimensions[1];
                // Rows and columns beyond the element counts are ignored, and cells the grid does
                // not reach keep whatever they held.
                int rows = Math.Min(grid.Length, d0.Elements.Count);
                for (int r = 0; r < rows; r++)
                {
                    int cols = Math.Min(grid[r].Length, d1.Elements.Count);
                    for (int c = 0; c < cols; c++)
                    {
                        MMElements combo = new MMElements();
                        combo.Add(d0.Elements[r]);
                        combo.Add(d1.Elements[c]);
                        node.AddMultipleInputValue(combo, grid[r][c]);
                    }
                }
                return true;
            }
            catch (Exception)
            {
                // Any failure is reported as not applied, and cells already written before it stay
                // in place.
                return false;
            }
        }

        /// <summary>Stores a multi-value literal on a node: on a constant with one dimension, one value per element; on a node without dimensions, as a plain series; otherwise not at all.</summary>
        private static bool ApplyMultipleInputs(IEquationNode node, string[] arrayValues)
        {
            // Built-in time nodes never take a value list.
            if (node.IsBuiltInTimeNode) return false;
            if (node.HasDimensions)
                return node.IsConstant && node.Dimensions.Count == 1 && ApplyToDimensionedConstant(node, arrayValues);
            try
            {
                // A null combination stores the values as the node's plain series.
                node.AddMultipleInputValues(null, arrayValues);
                return true;
            }
            catch (Exception) { return false; }
        }

        private static bool ApplyToDimensionedConstant(IEquationNode node, string[] arrayValues)
        {
            try
            {
                MMDimension dim = node.Dimensions[0];
                int n = dim.Elements.Count;
                // Values pair with elements by position, and the shorter of the two decides how
                // many are stored: three elements and five values store three, five elements and
                // three values store three.
                if (n > arrayValues.Length) n = arrayValues.Length;
                for (int i = 0; i < n; i++)
                {
                    MMElements combo = new MMElements(dim);
                    combo.Add(dim.Elements[i]);
                    node.AddMultipleInputValue(combo, arrayValues[i]);
                }
                return true;
            }
            catch (Exception) { return false; }
        }

        private static void BuildReports(IProject project, List<ObxReport> reports, List<string> warnings)
        {
            foreach (ObxReport rep in reports)
            {
                IReport outRep = project.NodeFactory.Report(project);
                // The report is added to the project before its title is set, unlike an edit,
                // which sets the title first and drops a report whose title is refused.
                project.Reports.Add(outRep);
                outRep.Title = rep.Title;
                // A build is not strict, so a line naming no item creates a placeholder for it
                // rather than failing.
                FillReport(project, outRep, rep, warnings, strict: false, reusable: null);
            }
        }

        private static void FillReport(IProject project, IReport report, ObxReport rep, List<string> warnings, bool strict, List<FenbeRo.IReportLine> reusable)
        {
            foreach (ObxReportLine tLine in rep.Lines)
            {
                // An empty line becomes a blank header whose name is a single space.
                if (string.IsNullOrEmpty(tLine.Text))
                {
                    project.NodeFactory.ReportHeader(report, 0, null).Name = " ";
                    continue;
                }
                if (tLine.Kind == ObxReportLineKind.Header || tLine.Kind == ObxReportLineKind.SubHeader)
                {
                    // Header is written as level 0 and subheader as level 1.
                    int etype = tLine.Kind == ObxReportLineKind.Header ? 0 : 1;
                    project.NodeFactory.ReportHeader(report, etype, null).Name = tLine.Text;
                    continue;
                }

                string lineName = tLine.Text;
                bool negated = false;
                // The name as written is tried first, so an item whose name really is wrapped in
                // brackets is found before the sign-turning reading is tried.
                IEquationNode node = project.FindEqnNodeByName(lineName, false);
                if (node == null && IsNegatedLineName(lineName))
                {
                    // "( Tax )" becomes "Tax": the outer brackets go and the inner text is
                    // trimmed.
                    lineName = lineName.Trim(); lineName = lineName.Substring(1, lineName.Length - 2).Trim();
                    negated = true;
                    node = project.FindEqnNodeByName(lineName, false);
                }
                if (node == null)
                {
                    if (strict)
                    {
                        warnings.Add(LoadWarnings.Error("report '" + rep.Title + "': the line '" + lineName + "' names no item; add the item in the same edit"));
                        continue;
                    }
                    // The placeholder created here is made through the node factory and is not
                    // placed in any group by this code.
                    node = project.NodeFactory.VariableNode(project);
                    node.Name = lineName;
                    warnings.Add("report '" + rep.Title + "': line '" + lineName + "' does not match any existing item; created a placeholder");
                }

                FenbeRo.IReportLine outLine = null;
                if (reusable != null)
                {
                    // A reused line is matched by the item it names; it is taken out of the pool,
                    // so an item listed twice reuses one old line and gets a new one for the
                    // second.
                    outLine = reusable.FirstOrDefault(l => l.AssociatedSchematicNode == node);
                    if (outLine != null) reusable.Remove(outLine);
                }
                // A restated line keeps everything in it the edit did not speak to, and
                // only the facts the edit decides are written.
                bool sameKind = outLine != null && WrittenKind(outLine) == tLine.Kind;
                if (outLine == null) outLine = project.NodeFactory.ReportLine(node, report);
                // The sign is always set from the line as written, so leaving out the brackets
                // restores the natural sign.
                outLine.SwitchSignForReport = negated;
                if (!sameKind)
                {
                    if (tLine.Kind == ObxReportLineKind.SubTotal) outLine.ReportFormatName = "ReportSubTotal";
                    else if (tLine.Kind == ObxReportLineKind.Total) outLine.ReportFormatName = "ReportTotal";
                    else if (outLine.SubTotalNotSumOfAbove) outLine.ReportFormatName = null;
                }
                // Lines are added in file order, which decides what each total sums above it.
                report.AddLine(outLine);

                if (tLine.Kind == ObxReportLineKind.Total || tLine.Kind == ObxReportLineKind.SubTotal)
                    ApplySumOfAbove(outLine, node, tLine.Kind == ObxReportLineKind.Total, rep.Title, warnings);
                // A plain line in place of a sum-of-above total is how the edit unmarks it; the rest of the line is the author's.
                else if (outLine.IsSumOfAbove) outLine.IsSumOfAbove = false;
            }
        }

        /// <summary>The reports an edit adds, replaces and deletes, the totals the replaced or deleted reports summed,
        /// and those of them no remaining report sums any more.</summary>
        private sealed class ReportPlan
        {
            /// <summary>
            /// Each existing report is paired with the block that replaces its lines.
            /// </summary>
            public readonly List<KeyValuePair<IReport, ObxReport>> Replace = new List<KeyValuePair<IReport, ObxReport>>();
            public readonly List<ObxReport> Add = new List<ObxReport>();
            public readonly List<IReport> Delete = new List<IReport>();
            /// <summary>
            /// Every item summed by a report that is being replaced or deleted, checked after the
            /// edit by CheckFormerTotals.
            /// </summary>
            public readonly HashSet<IEquationNode> TotalsNow = new HashSet<IEquationNode>();
            /// <summary>
            /// The subset of TotalsNow that no remaining report sums and no restated report marks
            /// as a total.
            /// </summary>
            public readonly HashSet<IEquationNode> NoLongerTotals = new HashSet<IEquationNode>();
        }

        /// <summary>Works out an edit's report changes without writing them: the reports to delete must exist, a new
        /// report's title must be a usable sheet name, and a total summed by a report that goes is no longer a total
        /// unless another report still sums it or a restated report marks it <c>&lt;t&gt;</c> or <c>&lt;st&gt;</c>.</summary>
        private static ReportPlan PlanReports(IProject project, List<ObxReport> blocks, List<string> deleteTitles,
                                              List<string> sheetsInTheEdit, List<string> warnings)
        {
            ReportPlan plan = new ReportPlan();

            foreach (string title in deleteTitles)
            {
                IReport report = FindReport(project, title);
                if (report == null) { warnings.Add(LoadWarnings.Error("delete_reports: there is no report called '" + title + "'")); continue; }
                // A title listed twice for deletion is counted once.
                if (!plan.Delete.Contains(report)) plan.Delete.Add(report);
            }

            HashSet<string> blockTitles = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (ObxReport block in blocks)
            {
                // Titles are trimmed and compared without regard to case, both against other
                // blocks and against existing reports.
                string title = (block.Title ?? string.Empty).Trim();
                // The second block with the same title is refused; the first is still planned.
                if (!blockTitles.Add(title)) { warnings.Add(LoadWarnings.Error("the changes hold two report blocks for '" + title + "'")); continue; }
                IReport existing = FindReport(project, title);
                if (existing != null && plan.Delete.Contains(existing))
                    warnings.Add(LoadWarnings.Error("report '" + title + "' is both replaced by a block and deleted"));
                else if (existing != null) plan.Replace.Add(new KeyValuePair<IReport, ObxReport>(existing, block));
                else
                {
                    // Only new titles are checked as sheet names; a replaced report keeps its
                    // current title.
                    string why = WhyNotAReportTitle(project, title, sheetsInTheEdit);
                    if (why != null) warnings.Add(LoadWarnings.Error("report '" + title + "': " + why));
                    else plan.Add.Add(block);
                }
            }

            // A report line may wrap its item's name in brackets to turn its sign,
            // so the name is compared both as written and unwrapped.
            HashSet<string> mentionedByARestatedReport = new HashSet<string>(blocks.SelectMany(b => b.Lines)
                .Where(l => l.Kind == ObxReportLineKind.Total || l.Kind == ObxReportLineKind.SubTotal)
                .SelectMany(l => new[] { l.Text.Trim(), IsNegatedLineName(l.Text) ? l.Text.Trim().Substring(1, l.Text.Trim().Length - 2).Trim() : l.Text.Trim() }),
                StringComparer.OrdinalIgnoreCase);
            // The reports going away include both the replaced and the deleted ones, since a
            // replaced report's old lines no longer count.
            HashSet<IReport> going = new HashSet<IReport>(plan.Replace.Select(p => p.Key).Concat(plan.Delete));
            foreach (IReport report in going)
                foreach (FenbeRo.IReportLine line in report.ReportLines.Where(l => !(l is IReportHeader) && l.IsSumOfAbove && l.AssociatedSchematicNode != null))
                {
                    IEquationNode node = line.AssociatedSchematicNode;
                    plan.TotalsNow.Add(node);
                    // A total that any surviving report still sums, or that a restated block marks
                    // <t> or <st> by name, stays a total.
                    if (!node.ReportLines.Any(l => l.IsSumOfAbove && l.ParentReport != null && !going.Contains(l.ParentReport) && project.Reports.Contains(l.ParentReport))
                        && !mentionedByARestatedReport.Contains(node.Name))
                        plan.NoLongerTotals.Add(node);
                }
            return plan;
        }

        private static IReport FindReport(IProject project, string title)
        {
            string wanted = (title ?? string.Empty).Trim();
            // Titles match after trimming and without regard to case; the first report that
            // matches wins.
            return project.Reports.FirstOrDefault(r => string.Equals((r.Title ?? string.Empty).Trim(), wanted, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>Why the text cannot be a new report's sheet name, or null when it can.</summary>
        private static string WhyNotAReportTitle(IProject project, string title, List<string> sheetsInTheEdit)
        {
            if (title.Length == 0) return "a report needs a title";
            // A report becomes a worksheet, so the title must fit within 31 characters; a
            // 32-character title is refused.
            if (title.Length > 31) return "a report becomes a sheet, and a sheet name can be at most 31 characters";
            if (title.IndexOfAny(CharactersNotInASheetName) >= 0) return "a report becomes a sheet, and a sheet name cannot contain / \\ * ? : [ or ]";
            if (new[] { "Results", "History", "Styles" }.Any(n => string.Equals(n, title, StringComparison.OrdinalIgnoreCase))) return "Calmeto or Excel reserves that sheet name";
            // Titles collide both with existing top-level groups and with sheets this same edit
            // creates, without regard to case.
            if (project.TopLevelGroups.Any(g => string.Equals(g.Name, title, StringComparison.OrdinalIgnoreCase)) || sheetsInTheEdit.Any(n => string.Equals(n, title, StringComparison.OrdinalIgnoreCase))) return "a sheet already has that name";
            return null;
        }

        private static void ApplyReports(IProject project, ReportPlan plan, List<string> warnings)
        {
            // Deletions run first, then replacements, then additions, matching the order in which
            // the plan was checked.
            foreach (IReport report in plan.Delete)
            {
                project.Reports.Remove(report);
                foreach (FenbeRo.IReportLine l in new List<FenbeRo.IReportLine>(report.ReportLines))
                {
                    report.RemoveLine(l, false);
                    // Each line is taken off its item as well as off the report, so the item no
                    // longer lists a report that is gone.
                    DetachFromItem(l);
                }
                // The calculated line cache is cleared so that nothing reads lines the report no
                // longer holds.
                report.ReportLinesCalculated = null;
                INode asNode = report as INode;
                if (asNode != null && project.Nodes.Contains(asNode)) project.Nodes.Remove(asNode);
            }

            foreach (KeyValuePair<IReport, ObxReport> pair in plan.Replace)
            {
                IReport report = pair.Key;
                List<FenbeRo.IReportLine> old = new List<FenbeRo.IReportLine>(report.ReportLines);
                // The old lines are taken off the report first; those with an item are offered
                // back for reuse so their settings survive.
                foreach (FenbeRo.IReportLine l in old) report.RemoveLine(l, false);
                List<FenbeRo.IReportLine> restatable = new List<FenbeRo.IReportLine>(old.Where(l => !(l is IReportHeader) && l.AssociatedSchematicNode != null));
                FillReport(project, report, pair.Value, warnings, strict: true, reusable: restatable);
                // Old lines left unclaimed after the refill belong to nothing, so they are taken
                // off their items.
                foreach (FenbeRo.IReportLine l in restatable) DetachFromItem(l);
                report.ReportLinesCalculated = null;
            }

            foreach (ObxReport block in plan.Add)
            {
                IReport created = project.NodeFactory.Report(project);
                // A title the sheet cannot take throws; the report is then
                // dropped from the project.
                try { created.Title = block.Title.Trim(); }
                catch (ArgumentException ex)
                {
                    warnings.Add(LoadWarnings.Error("report '" + block.Title + "': " + ex.Message));
                    INode asNode = created as INode;
                    if (asNode != null && project.Nodes.Contains(asNode)) project.Nodes.Remove(asNode);
                    continue;
                }
                project.Reports.Add(created);
                // A new report is strict: a line naming no item is an error, not a placeholder.
                FillReport(project, created, block, warnings, strict: true, reusable: null);
            }
        }

        /// <summary>Removes a report line that is no longer used from the item it named.</summary>
        private static void DetachFromItem(FenbeRo.IReportLine line)
        {
            if (line is IReportHeader) return;
            IEquationNode node = line.AssociatedSchematicNode;
            if (node != null && node.ReportLines.Contains(line)) node.ReportLines.Remove(line);
        }

        /// <summary>Deals with the items a replaced or deleted report summed that are no longer summed and hold no
        /// formula or values: an error when something still uses them or a report still shows them, otherwise the
        /// item is removed.</summary>
        private static void CheckFormerTotals(IProject project, ReportPlan plan, ICollection<string> deletedLater, List<string> warnings)
        {
            foreach (IEquationNode node in plan.TotalsNow)
            {
                // An item that some line still sums is fine and is skipped.
                if (node.IsSumOfAbove) continue;
                // An item already removed from the model is skipped.
                if (node.Group == null && !project.EquationNodes().Contains(node)) continue;
                // Names the edit deletes later are compared after trimming, so those items are not
                // judged here.
                if (deletedLater != null && deletedLater.Contains(node.Name.Trim())) continue;
                // An item with its own formula or values stays, since it does not depend on being
                // summed.
                if (!string.IsNullOrEmpty(node.EquationOBXInternal) || node.HasMultipleInputValues()) continue;

                // Users are found while ignoring the items the edit deletes later, so a dependency
                // on one of them does not count.
                List<string> users = ModelEdits.StillUsed(project, new HashSet<IEquationNode> { node }, deletedLater);
                if (users.Count > 0)
                    warnings.Add(LoadWarnings.Error("'" + node.Name + "' was a total the report summed, and " + string.Join("; ", users.Take(5)) + "; without the total it would be blank. Mark it <t> or <st>, or restate it with a formula"));
                else if (node.ReportLines.Any())
                    warnings.Add(LoadWarnings.Error("'" + node.Name + "' was a total the report summed and is now a plain line with no formula or values; mark it <t> or <st>, or restate it with a formula"));
                else
                {
                    warnings.Add("'" + node.Name + "' was a total that no report sums any more, and nothing uses it; it was removed");
                    // An item nothing uses and no report shows is removed, and this is reported as
                    // a warning, not an error.
                    project.RemoveNode(node, true, true);
                }
            }
        }

        /// <summary>The kind a report line is written as: a sum of the lines above by its own flag, otherwise by its format.</summary>
        private static ObxReportLineKind WrittenKind(FenbeRo.IReportLine line)
        {
            // The sum-of-above flag outranks the format, so a summed line reads as Total or
            // SubTotal by whether it includes the previous total.
            if (line.IsSumOfAbove) return line.SumOfAboveIncludesPreviousTotal ? ObxReportLineKind.Total : ObxReportLineKind.SubTotal;
            if (line.ReportFormatName == "ReportTotal") return ObxReportLineKind.Total;
            if (line.ReportFormatName == "ReportSubTotal") return ObxReportLineKind.SubTotal;
            return ObxReportLineKind.Plain;
        }

        /// <summary>True when a report line wraps its item's name in brackets, asking for the item's sign to be turned.</summary>
        private static bool IsNegatedLineName(string text)
        {
            string name = (text ?? "").Trim();
            // At least one character must sit inside the brackets, so "()" is not taken as a
            // turned sign.
            return name.Length > 2 && name[0] == '(' && name[name.Length - 1] == ')';
        }

        /// <summary>Marks a report line a sum of the lines above, and says when that is not what the line means: an item with its own formula or values is never filled in by Calmeto, and a balance item cannot sum what is above it.</summary>
        private static void ApplySumOfAbove(FenbeRo.IReportLine line, IEquationNode node, bool includesPreviousTotal, string reportTitle, List<string> warnings)
        {
            string kind = includesPreviousTotal ? "<t>" : "<st>";
            // A line whose item has a formula or values keeps the total styling its format gives
            // it but never gets the summing flag.
            if (!string.IsNullOrEmpty(node.EquationOBXInternal) || node.HasMultipleInputValues())
            {
                warnings.Add("report '" + reportTitle + "': " + kind + " line '" + node.Name + "' has its own formula or values, so it is styled as a total but not summed from the lines above");
                return;
            }
            // A balance item is refused the summing flag as well and is only styled.
            if (node.IsBalance)
            {
                warnings.Add("report '" + reportTitle + "': " + kind + " line '" + node.Name + "' is a balance item, which cannot be a sum of the lines above; styled as a total only");
                return;
            }
            // The previous-total setting is written before the flag is turned on.
            line.SumOfAboveIncludesPreviousTotal = includesPreviousTotal;
            line.IsSumOfAbove = true;
        }
    }
}
