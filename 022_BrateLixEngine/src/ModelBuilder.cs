/*
 * Turns a parsed document into a populated project in one pass. Build creates and resets the
 * project and registers the declared dimensions. It then walks the sections in order. The
 * time-parameter section sets the primary and secondary time axes. Every other section resolves or
 * creates its group from its dotted name, applies any table-axis declaration and stages its parsed
 * lines. It then folds period overrides into their base formulas and applies each line as a
 * variable, balance or dimensioned input. Standard time items are seeded after all sections, and
 * reports are built last so their lines can find items by name.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using ModelMaker;
using ModelMaker.Models;
using FenbeRo;

namespace BrateLix.Engine
{
    /// <summary>
    /// Builds a live FenbeRo project (ModelMaker.Models.Project) from a
    /// parsed ObxDocument: time parameters, dimension declarations, section
    /// groups, formula lines (including balance/flow conversion and
    /// dimensioned combination lines), standard time items and reports.
    /// </summary>
    internal static class ModelBuilder
    {
        /// <summary>
        /// Returns the built project. The warnings list collects readable messages for lines and
        /// declarations that were skipped or altered, and the build carries on past them. Sections
        /// are processed in document order, so a later line naming an item that an earlier section
        /// created reuses that node through ApplyFormulaLine instead of creating a second one.
        /// </summary>
        public static IProject Build(ObxDocument doc, List<string> warnings)
        {
            // Predefined nodes are ensured and the project is reset before any document content is
            // added.
            var project = new Project(NodeFactory.Instance);
            project.EnsurePredefinedNodes();
            project.Reset(true);

            // Dimension declarations are registered before the section loop so
            // that <ax> declarations and <a>/<e> lines can resolve them.
            RegisterDimensionDeclarations(project, doc.Dimensions, warnings);

            // 3 is the position of the first ordinary top-level group.
            int tlgIndex = 3;
            // Seeds a lookup of the groups already in the project, keyed by fully qualified name
            // with ordinal, case-sensitive matching. A section naming an existing group then
            // resolves without walking the tree. GetOrMakeGroupOfFullyQualifiedName adds to this
            // lookup as it creates groups.
            var groupCache = new Dictionary<string, IGroupNode>(StringComparer.Ordinal);
            foreach (var g in project.Nodes.OfType<IGroupNode>())
            {
                groupCache[g.FullyQualifiedName] = g;
            }

            foreach (var section in doc.Sections)
            {
                if (string.Equals(section.Name, "Time.Parameters", StringComparison.Ordinal))
                {
                    ProcessTimeParameters(section.RawLines, project, warnings);
                    continue;
                }

                // Counting top-level groups before and after the lookup shows whether a new
                // top-level group was inserted at tlgIndex. Only then is the index advanced, so
                // new groups keep document order. Example: sections A.x, B, A.y with neither A nor
                // B present insert A at 3 and B at 4, and A.y reuses A without moving the index.
                var tlgCount = project.TopLevelGroups.Count();
                var destGroup = GetOrMakeGroupOfFullyQualifiedName(section.Name, project, tlgIndex, groupCache);
                if (project.TopLevelGroups.Count() > tlgCount)
                {
                    tlgIndex++;
                }
                if (destGroup == null)
                {
                    // Fallback so the section's items are not lost.
                    destGroup = project.UnallocatedGroup;
                }

                // The table axis is set on the group before any of the section's items are created
                // or moved into it.
                ApplyTableAxis(project, destGroup, section, warnings);

                // Stage the section's lines first: <p> period-override rows
                // are composed onto their base rows once the whole section is
                // known (ComposePeriodOverrides).
                var sectionLines = new List<NameAndFormula>();
                foreach (var rawLine in section.RawLines)
                {
                    // An unparseable line produces a warning quoting at most its first 80
                    // characters and is left out of the section; later lines are still read.
                    var item = ObxMarkup.ParseNameAndFormula(rawLine);
                    if (item == null)
                    {
                        warnings.Add(SkipWarning(section.Name, rawLine));
                        continue;
                    }
                    sectionLines.Add(item);
                }

                // Lines are applied in section order after composition. The override rows are gone
                // by now, and each overridden base row carries the nested IF as its expression.
                foreach (var item in ComposePeriodOverrides(sectionLines, section.Name, warnings))
                {
                    ApplyFormulaLine(project, destGroup, item, warnings);
                }
            }

            // Seeding runs after every section, so time items the document itself defines are
            // found by EnsureStandardTimeItem and keep their equations instead of receiving the
            // defaults.
            SeedStandardTimeItems(project, warnings);
            // Reports come last because each item line looks its node up by name, and only now do
            // all section items exist.
            BuildReports(project, doc.Reports, warnings);
            return project;
        }

        // Seeds the built-in Time items (start date, period counter, period
        // length in months, period start and period end) so that formulas
        // referencing them resolve. Items the model already declares keep
        // their own equations.
        private static void SeedStandardTimeItems(IProject project, List<string> warnings)
        {
            // Without a primary time axis there is nothing to derive period formulas from, so no
            // standard items are seeded.
            var primary = project.TimeNode(TimeAxis.Primary);
            if (primary == null)
            {
                return;
            }

            // Seeded items go to the factors group when the project has one, else to the
            // unallocated group; items found by standard name stay where they are.
            var builtInTimeGroup = project.FactorsGroup ?? project.UnallocatedGroup;
            var timeStep = primary.TimeStep;

            // The start date is stored as a whole OLE Automation day serial. ToOADate gives days
            // as a double, the int cast drops the time-of-day fraction, and the text is written
            // with invariant culture so the equation does not depend on the machine's locale. This
            // is the only item seeded as constant.
            var startDateNode = EnsureStandardTimeItem(project, builtInTimeGroup,
                                StandardNameEnum.StartDate, true,
                                ((int)primary.StartDate.ToOADate()).ToString(CultureInfo.InvariantCulture));

            // The period counter adds one to its previous value each period; the fixed-step start
            // formula below treats a count of 1 as the first period.
            var periodCountEqn = EnsureStandardTimeItem(project, builtInTimeGroup,
                                  StandardNameEnum.NextTimeDatum, false, "PREVIOUSVALUE() + 1");

            string timeModelPeriodEqn;
            string timeInValueEqn = null;
            string timeInValueSuffix;
            // Per cadence, the switch picks the period-length equation and the style of start and
            // end formula. timeInValueSuffix acts as a flag. An empty string selects the
            // month-based start formula. Null with a non-null timeInValueEqn selects the
            // fixed-step IF formula. Null with a null timeInValueEqn, as in the default case,
            // leaves start and end unseeded. timeInValueEqn is the offset added to a period's
            // start to get its end; for a day it is TIME(23,59,59), one second short of the next
            // day.
            switch (timeStep)
            {
                case timeStep.minute:
                    timeModelPeriodEqn = "NA()";
                    timeInValueSuffix = null;
                    timeInValueEqn = " + TIME(0,1,-1)";
                    break;
                case timeStep.hour:
                    timeModelPeriodEqn = "NA()";
                    timeInValueEqn = " + TIME(1,0,-1)";
                    timeInValueSuffix = null;
                    break;
                case timeStep.day:
                    timeModelPeriodEqn = "NA()";
                    timeInValueEqn = " + TIME(23,59,59)";
                    timeInValueSuffix = null;
                    break;
                case timeStep.week:
                    timeModelPeriodEqn = "NA()";
                    timeInValueEqn = " + 7 - TIME(0,0,1)";
                    timeInValueSuffix = null;
                    break;
                // Month-based cadences: the month count per period is baked
                // into the period-length item.
                case timeStep.month:
                case timeStep.quarter:
                case timeStep.semiAnnual:
                case timeStep.year:
                    // The months-per-period count is written with invariant culture as a plain
                    // numeric equation; the end-date formula below passes this item to EDATE.
                    timeModelPeriodEqn = primary.MonthsPerPeriod.ToString(CultureInfo.InvariantCulture);
                    timeInValueSuffix = string.Empty;
                    break;
                // An unrecognised cadence still gets the period-length item set to NA(). With both
                // markers null, the start and end items are seeded with no equation.
                default:
                    warnings.Add("standard time items: unsupported primary TIME PERIOD '"
                                 + timeStep.ToString() + "'; seeded without period formulas");
                    timeModelPeriodEqn = "NA()";
                    timeInValueSuffix = null;
                    break;
            }

            // Sub-monthly cadences have no whole number of months per period, hence NA() for them.
            var timeModelPeriodNode = EnsureStandardTimeItem(project, builtInTimeGroup,
                                      StandardNameEnum.TimeInValueModelPeriods, false, timeModelPeriodEqn);

            string timeInValueModelEqn = null;
            // Month-based cadences take their start formula from
            // TimePeriod.ModelPeriodStartFormula. It receives the hybrid-timeline flag and the
            // equation-format names of the counter, start-date and period-length items.
            if (timeInValueSuffix != null && timeInValueSuffix.Length == 0)
            {
                timeInValueModelEqn = TimePeriod.ModelPeriodStartFormula(project.UseHybridTimeline,
                                                                         periodCountEqn.VarNameInEquationFormat,
                                                                         startDateNode.VarNameInEquationFormat,
                                                                         timeModelPeriodNode.VarNameInEquationFormat);
            }
            else if (timeInValueSuffix == null && timeInValueEqn != null)
            {
                // endSuffix is the step from one period start to the next; 1 and 7 are day counts
                // because the dates are day serials. Example for a day cadence with counter [C]
                // and start [S]: IF([C] =1, [S], PREVIOUSVALUE() + 1). Week takes the final 7
                // because minute, hour, day and week are the only cadences that reach this branch.
                var endSuffix = timeStep == timeStep.hour ? " TIME(1,0,0) )"
                              : timeStep == timeStep.day ? " 1)"
                              : timeStep == timeStep.minute ? " TIME(0,1,0) )"
                              : " 7)";
                timeInValueModelEqn = "IF(" + periodCountEqn.VarNameInEquationFormat
                                      + " =1, " + startDateNode.VarNameInEquationFormat
                                      + ", PREVIOUSVALUE() +" + endSuffix;
            }
            var timeInValueNode = EnsureStandardTimeItem(project, builtInTimeGroup,
                                  StandardNameEnum.TimeInValue, false, timeInValueModelEqn);

            string timeInValueEndEqn = null;
            // An end date is built only when a start formula exists. Fixed-step cadences add the
            // switch's offset to the start, for example [start] + 7 - TIME(0,0,1) for a week, one
            // second before the next start. Month-based cadences use EDATE(start, months) - 1, the
            // day before the next period begins.
            if (timeInValueModelEqn != null)
            {
                timeInValueEndEqn = timeInValueEqn != null
                    ? timeInValueNode.VarNameInEquationFormat + timeInValueEqn
                    : "EDATE(" + timeInValueNode.VarNameInEquationFormat + ", "
                      + timeModelPeriodNode.VarNameInEquationFormat + ") - 1";
            }
            // Seeded last because its equation refers to the start and period-length items created
            // above.
            EnsureStandardTimeItem(project, builtInTimeGroup,
                                   StandardNameEnum.TimeInValueModelPeriodsStartForEndDate, false, timeInValueEndEqn);
        }

        // Find-or-create a standard Time item, returning the existing node
        // untouched if the model already declares this StandardName
        private static IEquationNode EnsureStandardTimeItem(
            IProject project, IGroupNode destination,
            StandardNameEnum standardName, bool isConstant, string standardEquation)
        {
            // deleted nodes are searched too, so that a holder of this
            // StandardName is reused rather than duplicated
            var node = project.FindStandardNode(standardName, true, true);
            // created marks a node added here; such a node may have its constant flag set even
            // though it is neither an input nor a placeholder.
            var created = false;
            if (node == null)
            {
                // A new item is added, moved into the destination group, given the standard
                // display name and tagged with the standard name, so later FindStandardNode calls
                // find it.
                node = project.AddNewVariable();
                node.MoveToGroup(destination);
                node.Name = StandardNodeNames.StandardNameForNode(standardName);
                node.StandardName = standardName;
                created = true;
            }

            // An equation the model already assigned to this node must not be
            // clobbered by seeding.
            if ((created || node.IsInput || node.IsPlaceholder)
                && node.IsConstant != isConstant
                && string.IsNullOrWhiteSpace(node.EquationOBXInternal))
            {
                // PauseUpdates is switched on only around the flag change. Its previous value is
                // restored in finally, so an exception cannot leave it on and an outer pause is
                // not cleared.
                var previousPauseUpdates = UIGlobals.PauseUpdates;
                UIGlobals.PauseUpdates = true;
                try
                {
                    node.IsConstant = isConstant;
                }
                finally
                {
                    UIGlobals.PauseUpdates = previousPauseUpdates;
                }
            }

            // The default equation goes only into an empty equation, so a formula the model
            // declared survives. A null standardEquation, as for unsupported cadences, leaves the
            // equation untouched.
            if (standardEquation != null && string.IsNullOrWhiteSpace(node.EquationOBXInternal))
            {
                node.EquationOBXInternal = standardEquation;
            }

            return node;
        }

        private static string SkipWarning(string sectionName, string raw)
        {
            // Long lines are cut to their first 80 characters, so a single malformed line cannot
            // flood the warning text.
            var snippet = raw.Length > 80 ? raw.Substring(0, 80) : raw;
            return "skipped unparseable line in section '" + sectionName + "': '" + snippet + "'";
        }

        // Per-item cap on the number of composed <p> overrides.
        private const int MaxOverridesPerItem = 8;

        /// <summary>
        /// Composes a section's <p> period-override rows into a nested IF on
        /// each overridden base row's formula, and drops the override rows
        /// themselves.
        /// </summary>
        internal static List<NameAndFormula> ComposePeriodOverrides(
            List<NameAndFormula> lines, string sectionName, List<string> warnings)
        {
            // A quick scan for any override row. When none is found, the caller gets back the same
            // list object, not a copy.
            var hasAny = false;
            foreach (var line in lines)
            {
                if (line.HasOverrideWindow) { hasAny = true; break; }
            }
            // no overrides anywhere: the section list is returned unchanged
            if (!hasAny) { return lines; }

            // Override rows are grouped by item name ignoring case and keep their document order,
            // so all overrides of one item compose onto one base row whatever their letter case.
            var byBase = new Dictionary<string, List<NameAndFormula>>(StringComparer.OrdinalIgnoreCase);
            foreach (var line in lines)
            {
                if (!line.HasOverrideWindow) { continue; }
                // overrides are not supported on dimensioned (<a>/<e>) lines
                if (line.ApplicableDimensionNames != null || line.ComboElementNames != null)
                {
                    // A dimensioned override is warned about and not grouped. Because the result
                    // loop skips every override row, it is dropped entirely.
                    warnings.Add("<p> override ignored on dimensioned line [" + line.Name
                        + "] in '" + sectionName + "'");
                    continue;
                }
                List<NameAndFormula> overrides;
                if (!byBase.TryGetValue(line.Name, out overrides))
                {
                    overrides = new List<NameAndFormula>();
                    byBase[line.Name] = overrides;
                }
                overrides.Add(line);
            }

            // The second pass keeps the document order of non-override rows. composed records the
            // names already handled, so only the first base row of a repeated name receives the
            // overrides; later duplicates pass through unchanged.
            var result = new List<NameAndFormula>();
            var composed = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (var line in lines)
            {
                if (line.HasOverrideWindow) { continue; }
                List<NameAndFormula> overrides;
                if (byBase.TryGetValue(line.Name, out overrides) && !composed.Contains(line.Name))
                {
                    composed.Add(line.Name);
                    // a comma-list input cannot be wrapped in an IF
                    if (HasTopLevelComma(line.Expression))
                    {
                        warnings.Add("[" + line.Name + "]: <p> overrides ignored - the base is a comma-list input ('" + sectionName + "')");
                    }
                    else
                    {
                        // The base row's expression is replaced in place, so the same
                        // NameAndFormula object in the input list changes as well.
                        line.Expression = ComposeNestedIf(line, overrides, sectionName, warnings);
                    }
                }
                result.Add(line);
            }
            // A group whose name matched no base row is reported once, and its override rows are
            // not in the result.
            foreach (var unmatched in byBase)
            {
                if (!composed.Contains(unmatched.Key))
                {
                    warnings.Add("<p> override(s) for [" + unmatched.Key + "] have no base definition in '" + sectionName + "'; ignored");
                }
            }
            return result;
        }

        /// <summary>
        /// Builds the IF chain from the base expression and at most MaxOverridesPerItem accepted
        /// windows. Candidates are taken in document order. Each one is checked against those
        /// already accepted, and any overlap rejects the later candidate.
        /// </summary>
        private static string ComposeNestedIf(NameAndFormula baseline, List<NameAndFormula> overrides, string sectionName, List<string> warnings)
        {
            var applied = new List<NameAndFormula>();
            foreach (var candidate in overrides)
            {
                // The cap counts accepted overrides only, so rejected overlapping windows do not
                // use up the limit. The first candidate past the cap ends the loop, and all
                // remaining ones are dropped.
                if (applied.Count >= MaxOverridesPerItem)
                {
                    warnings.Add("["
                        + baseline.Name
                        + "]: more than "
                        + MaxOverridesPerItem.ToString()
                        + " <p> overrides; extras ignored ('"
                        + sectionName
                        + "')");
                    break;
                }
                var hasOverlap = false;
                foreach (var accepted in applied)
                {
                    // Inclusive interval overlap test: windows 3..5 and 5..6 overlap because they
                    // share period 5, while 3..5 and 6..8 do not. This relies on both bounds being
                    // present on every override row, since they are read through .Value.
                    if (candidate.OverrideStart.Value <= accepted.OverrideEnd.Value
                        && accepted.OverrideStart.Value <= candidate.OverrideEnd.Value)
                    {
                        hasOverlap = true;
                        break;
                    }
                }
                if (hasOverlap)
                {
                    warnings.Add("["
                        + baseline.Name
                        + "]: overlapping <p> window "
                        + candidate.OverrideStart.ToString()
                        + ".."
                        + candidate.OverrideEnd.ToString()
                        + " ignored ('"
                        + sectionName
                        + "')");
                }
                else
                {
                    applied.Add(candidate);
                }
            }

            var composed = baseline.Expression;
            // Wrapping from the last accepted override backwards makes the first accepted one the
            // outermost IF, so it is tested first. Example: base 10 with overrides 3..5 → 20 and 7
            // → 30 gives IF(AND([Period number] >= 3, [Period number] <= 5), 20, IF([Period
            // number] = 7, 30, 10)).
            for (var index = applied.Count - 1; index >= 0; index--)
            {
                var ov = applied[index];

                // A single-period window gets an equality test; a wider one gets an AND over an
                // inclusive range.
                var cond = ov.OverrideStart.Value == ov.OverrideEnd.Value
                    ? "[Period number] = " + ov.OverrideStart.Value.ToString()
                    : "AND([Period number] >= " + ov.OverrideStart.Value.ToString() + ", [Period number] <= " + ov.OverrideEnd.Value.ToString() + ")";
                composed = "IF(" + cond + ", " + ov.Expression + ", " + composed + ")";
            }
            return composed;
        }

        /// <summary>
        /// Reports whether the expression has a comma outside all parentheses, double quotes and
        /// square brackets, meaning a list of values rather than one formula. Examples: 1,2,3 →
        /// true; MAX(1,2) → false; [a,b] + 1 → false. Quotes and brackets are scanned as opaque
        /// runs up to their closing character, with no nesting or escaping. A depth driven negative
        /// by an extra ) still counts as top level.
        /// </summary>
        private static bool HasTopLevelComma(string expression)
        {
            if (string.IsNullOrEmpty(expression)) { return false; }
            var depth = 0;
            var inQuote = false;
            var inBracket = false;
            for (var index = 0; index < expression.Length; index++)
            {
                var c = expression[index];
                if (inQuote) { if (c == '"') { inQuote = false; } continue; }
                if (inBracket) { if (c == ']') { inBracket = false; } continue; }
                switch (c)
                {
                    case '"': inQuote = true; break;
                    case '[': inBracket = true; break;
                    case '(': depth++; break;
                    case ')': depth--; break;
                    // Operators are matched explicitly but change no state; any other character is
                    // ignored the same way.
                    case '*': case '+': break;
                    case ',': if (depth <= 0) { return true; } break;
                }
            }
            return false;
        }

        // Applies an <ax> declaration: the section's group lays the declared
        // dimensions out across as table rows.
        private static void ApplyTableAxis(IProject project, IGroupNode destGroup, ObxSection section, List<string> warnings)
        {
            // A section without an <ax> declaration leaves the group untouched.
            if (section.AxisDimensionNames == null) { return; }
            if (section.HasConflictingAxisDeclaration)
            {
                warnings.Add("section '" + section.Name + "': repeated <ax> declarations differ; the first wins");
            }

            // A dotless name is a top-level section, which is refused along with any group that
            // reports it cannot hold dimensions across.
            if (!section.Name.Contains(".") || !destGroup.CanHaveDimensionsAcross)
            {
                warnings.Add("section '" + section.Name + "': <ax> is only supported on subsections of the Inputs sheet; declaration ignored");
                return;
            }

            // Dimensions are collected in declaration order and matched to project dimensions by
            // name, ignoring case. The group is changed only after all of them resolve, so one
            // unknown name leaves it exactly as it was.
            var dims = new MMDimensions();
            foreach (var dimName in section.AxisDimensionNames)
            {
                MMDimension found = null;
                foreach (var d in project.Dimensions)
                {
                    if (string.Equals(d.Name, dimName, StringComparison.OrdinalIgnoreCase))
                    {
                        found = d;
                        break;
                    }
                }
                if (found == null)
                {
                    warnings.Add("section '" + section.Name + "': <ax> names undeclared dimension '" + dimName + "'; declaration ignored");
                    return;
                }
                dims.Add(found);
            }

            // The time axis switches to table rows together with the dimension assignment.
            destGroup.TimeAxis = TimeAxis.TableRows;
            destGroup.DimensionsAcross = dims;
        }

        /// <summary>
        /// Runs before any section so that lines can refer to these dimensions. A name already in
        /// the project is skipped silently, so a repeated name keeps the dimension registered
        /// first.
        /// </summary>
        private static void RegisterDimensionDeclarations(IProject project, List<ObxDimensionDeclaration> declarations, List<string> warnings)
        {
            foreach (var decl in declarations)
            {
                if (project.Dimensions.Contains(decl.Name))
                {
                    continue;
                }

                var elementTexts = decl.ElementTexts.ToArray();
                // The dimension type is chosen from the element texts and its treatment is set
                // before the elements are validated; both happen while the dimension is not yet in
                // the project.
                var dim = ClassifyDimension(decl.Name, elementTexts);
                ApplyTreatment(dim, decl, warnings);
                try
                {
                    // The elements are validated together against the new dimension. When
                    // validation throws, the dimension is not added to the project.
                    var validated = MMElements.GetInstanceIfElementsValid(elementTexts, dim);
                    dim.Elements.AddRange(validated);
                    project.Dimensions.Add(dim);
                }
                catch (CalmetoElementInvalidException ex)
                {
                    warnings.Add("dimension '" + decl.Name + "': " + ex.Message);
                }
            }
        }

        // Maps the declared treatment text: "alternatives" -> Alternatives,
        // "segments" -> Segments; anything else is reported and left unset.
        private static void ApplyTreatment(MMDimension dim, ObxDimensionDeclaration decl, List<string> warnings)
        {
            // A missing treatment keeps the dimension's default treatment; the matches below
            // ignore case.
            if (string.IsNullOrEmpty(decl.TreatmentText))
            {
                return;
            }

            if (string.Equals(decl.TreatmentText, "alternatives", StringComparison.OrdinalIgnoreCase))
            {
                dim.AlternativesOrSegments = SubscriptTreatmentType.Alternatives;
                return;
            }

            if (string.Equals(decl.TreatmentText, "segments", StringComparison.OrdinalIgnoreCase))
            {
                dim.AlternativesOrSegments = SubscriptTreatmentType.Segments;
                return;
            }

            warnings.Add("dimension '" + decl.Name + "': unknown treatment '" + decl.TreatmentText + "'; using segments");
        }

        // All-numeric element names give a numeric dimension.
        private static readonly System.Text.RegularExpressions.Regex NumericElementRegex =
            new System.Text.RegularExpressions.Regex("^[0-9_]+$", System.Text.RegularExpressions.RegexOptions.Compiled);

        // A dimension whose elements are all numeric becomes a numeric
        // dimension, one whose elements are all midnight dates a date
        // dimension, and anything else a plain dimension.
        private static MMDimension ClassifyDimension(string name, string[] elementTexts)
        {
            // Both flags start true and are cleared by any element that fails its test, so an
            // empty element list counts as numeric. Numeric is tested first, so texts passing both
            // tests give a numeric dimension.
            var allNumeric = true;
            var allDate = true;
            foreach (var element in elementTexts)
            {
                if (!IsNumericElementText(element))
                {
                    allNumeric = false;
                }
                if (!IsDateElementText(element))
                {
                    allDate = false;
                }
            }

            if (allNumeric)
            {
                return new MMDimensionNumeric(name);
            }
            if (allDate)
            {
                return new MMDimensionDate(name);
            }
            return new MMDimension(name);
        }

        /// <summary>
        /// Accepts digits and underscores, or two such parts joined by a single colon. Examples: 42
        /// and 1_000 → true; 1:12 → true; 1:2:3 has three parts and 1: has an empty part, so both
        /// give false; 1.5 → false. The regex needs at least one character, so an empty text fails.
        /// </summary>
        private static bool IsNumericElementText(string text)
        {
            if (text.IndexOf(':') >= 0)
            {
                // a:b element syntax
                var parts = text.Split(':');
                return parts.Length == 2 && IsNumericElementText(parts[0]) && IsNumericElementText(parts[1]);
            }
            return NumericElementRegex.IsMatch(text);
        }

        /// <summary>
        /// With NoCurrentDateDefault, text holding only a time gets the minimum date rather than
        /// today's date. The MinValue comparison then rejects a bare midnight time such as 00:00.
        /// Any time of day other than midnight also fails.
        /// </summary>
        private static bool IsDateElementText(string text)
        {
            DateTime parsed;
            // a valid midnight date in the current culture, other than the
            // DateTime.MinValue default
            return DateTime.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.NoCurrentDateDefault, out parsed)
                   && parsed.Hour == 0 && parsed.Minute == 0 && parsed.Second == 0 && parsed.Millisecond == 0
                   && parsed > DateTime.MinValue;
        }

        /// <summary>
        /// Applies each Time.Parameters line to the primary time node, or to the secondary one for
        /// names starting with SECONDARY. Names are compared case-sensitively. Values that do not
        /// parse are ignored without a warning, except for START DATE and for cadences beyond a
        /// year. Unknown names are skipped silently.
        /// </summary>
        private static void ProcessTimeParameters(List<string> rawLines, IProject project, List<string> warnings)
        {
            var primary = project.TimeNode(TimeAxis.Primary);

            foreach (var rawLine in rawLines)
            {
                var item = ObxMarkup.ParseNameAndFormula(rawLine);
                if (item == null)
                {
                    warnings.Add(SkipWarning("Time.Parameters", rawLine));
                    continue;
                }

                // Each recognised name ends with continue, so one line sets at most one parameter.
                if (string.Equals(item.Name, "DURATION", StringComparison.Ordinal))
                {
                    int duration;
                    // A non-integer duration leaves the current period count unchanged.
                    if (int.TryParse(item.Expression, out duration))
                    {
                        primary.NumberOfPeriods = duration;
                    }
                    continue;
                }

                if (string.Equals(item.Name, "TIME PERIOD", StringComparison.Ordinal))
                {
                    timeStep step;
                    // The name is parsed ignoring case, so month and Month both match. A numeric
                    // string also parses, to the member with that value.
                    if (Enum.TryParse<timeStep>(item.Expression, true, out step))
                    {
                        // only the plain cadences up to Year are accepted
                        if (step > timeStep.year)
                        {
                            // step > timeStep.year relies on the enum's declared order: members
                            // declared after year are rejected with a warning, and the current
                            // step is kept.
                            warnings.Add("[TIME PERIOD] '" + item.Expression + "' is not a plain cadence; use Week/Month/Quarter/SemiAnnual/Year (+ [USE HYBRID TIMELINE] for a mid-model cadence change)");
                        }
                        else
                        {
                            primary.TimeStep = step;
                        }
                    }
                    continue;
                }

                if (string.Equals(item.Name, "USE HYBRID TIMELINE", StringComparison.Ordinal))
                {
                    int useHybrid;
                    // Any non-zero integer turns the hybrid timeline on and 0 turns it off;
                    // non-integer text leaves the flag unchanged.
                    if (int.TryParse(item.Expression, out useHybrid))
                    {
                        project.UseHybridTimeline = useHybrid != 0;
                    }
                    continue;
                }

                if (string.Equals(item.Name, "START DATE", StringComparison.Ordinal))
                {
                    var oa = 0.0;
                    // The value must be an invariant-culture number strictly between 0 and
                    // 2958466, the range DateTime.FromOADate accepts, so FromOADate cannot throw
                    // here. A fractional serial keeps its time of day in StartDate, though the
                    // seeded start-date item later truncates it.
                    if (double.TryParse(item.Expression, NumberStyles.Float, CultureInfo.InvariantCulture, out oa) && oa > 0 && oa < 2958466)
                    {
                        primary.StartDate = DateTime.FromOADate(oa);
                    }
                    else
                    {
                        warnings.Add("[START DATE] ignored: '" + item.Expression + "' is not an Excel date serial");
                    }
                    continue;
                }

                // A "SECONDARY ..." item configures the secondary time axis,
                // creating it on first use.
                if (item.Name.StartsWith("SECONDARY ", StringComparison.Ordinal))
                {
                    // The secondary node is created by the first SECONDARY line and added to the
                    // project's nodes with the primary's current start date.
                    var secondary = project.TimeNode(TimeAxis.Secondary);
                    if (secondary == null)
                    {
                        secondary = project.NodeFactory.TimeNode();
                        secondary.StartDate = primary.StartDate;
                        secondary.Axis = TimeAxis.Secondary;
                        project.Nodes.Add(secondary);
                    }

                    // The text after the prefix selects the parameter. Only DURATION and TIME
                    // PERIOD are recognised; others are skipped silently.
                    var secondaryParamName = item.Name.Substring("SECONDARY ".Length);
                    if (string.Equals(secondaryParamName, "DURATION", StringComparison.Ordinal))
                    {
                        int duration;
                        if (int.TryParse(item.Expression, out duration))
                        {
                            secondary.NumberOfPeriods = duration;
                        }
                        continue;
                    }

                    if (string.Equals(secondaryParamName, "TIME PERIOD", StringComparison.Ordinal))
                    {
                        timeStep step;
                        // Unlike the primary, this parse uses the case-sensitive overload and has
                        // no cadence limit.
                        if (Enum.TryParse<timeStep>(item.Expression, out step))
                        {
                            secondary.TimeStep = step;
                        }
                    }
                    continue;
                }
            }

            // Syncing again after the loop covers a START DATE line that comes after the SECONDARY
            // lines, and a secondary axis that already existed.
            var secondaryNode = project.TimeNode(TimeAxis.Secondary);
            if (secondaryNode != null)
            {
                // The secondary axis starts at the primary start date.
                secondaryNode.StartDate = primary.StartDate;
            }
        }

        /// <summary>
        /// Finds or creates the group for a dotted section name: the first
        /// segment names a top-level group (created at tlgIndex if missing);
        /// existing child groups are followed for the following segments and any
        /// missing segments are created under the deepest match.
        /// </summary>
        private static IGroupNode GetOrMakeGroupOfFullyQualifiedName(
            string groupFullyQualifiedName, IProject project, int tlgIndex, Dictionary<string, IGroupNode> groupCache)
        {
            // A cache hit returns at once, so repeated sections naming the same path share one
            // group.
            IGroupNode fullyQualifiedGroup;
            if (groupCache.TryGetValue(groupFullyQualifiedName, out fullyQualifiedGroup))
            {
                return fullyQualifiedGroup;
            }
            fullyQualifiedGroup = null;

            // The name is split on every dot. The first segment names the top-level group and is
            // matched exactly, case-sensitively.
            var groupPath = groupFullyQualifiedName.Split('.');

            var topLevelGroup = project.TopLevelGroups.FirstOrDefault(g => g.Name == groupPath[0]);

            if (topLevelGroup == null)
            {
                // A missing top-level group is created and inserted at tlgIndex among the
                // project's top-level nodes; Build detects this through the changed top-level
                // group count.
                fullyQualifiedGroup = project.NodeFactory.GroupNode(project);
                fullyQualifiedGroup.Name = groupPath[0];
                project.TopLevelNodes.Insert(tlgIndex, fullyQualifiedGroup);
                topLevelGroup = fullyQualifiedGroup;
            }
            fullyQualifiedGroup = topLevelGroup;

            if (groupPath.Length > 1)
            {
                // Walks down existing child groups by exact name as far as they match. Example:
                // for Inputs.Costs.Labour, where Inputs holds Costs but Costs has no Labour, the
                // walk stops at Costs with level 2, and the loop below creates Labour under it.
                var level = 1;
                var parent = topLevelGroup;
                IGroupNode matchingChild;
                do
                {
                    matchingChild = parent.Children
                        .OfType<IGroupNode>()
                        .FirstOrDefault(x => x.Name == groupPath[level]);

                    if (matchingChild != null)
                    {
                        parent = matchingChild;
                        level++;
                    }
                }
                while (level < groupPath.Length && matchingChild != null);

                fullyQualifiedGroup = parent;
                // Each missing segment is created under the one before it.
                while (level < groupPath.Length)
                {
                    var newGroup = project.NodeFactory.GroupNode(project);
                    newGroup.Name = groupPath[level];
                    newGroup.MoveToGroup(fullyQualifiedGroup);
                    fullyQualifiedGroup = newGroup;
                    level++;
                }
            }

            // The resolved group is cached under its full name.
            if (fullyQualifiedGroup != null)
            {
                // Only the full requested path is cached. Intermediate groups created along the
                // way are found later by walking the tree, not from the cache.
                groupCache[groupFullyQualifiedName] = fullyQualifiedGroup;
            }

            return fullyQualifiedGroup;
        }

        /// <summary>
        /// Creates or updates the item named by a line, inside the section's group. An existing
        /// item is reused by name. A formula containing BEG() makes the item a balance and anything
        /// else makes it a flow variable, converting between the two when the existing node is the
        /// other kind. Units are set only when the line gives them, and the name is rewritten from
        /// the line at the end.
        /// </summary>
        private static void ApplyFormulaLine(IProject project, IGroupNode section, NameAndFormula item, List<string> warnings)
        {
            var existing = project.FindEqnNodeByName(item.Name, false);
            IEquationNode tnode = existing;

            if (existing != null)
            {
                // An existing node counts as movable when it is an input, a placeholder, or an
                // equation-less item of a header group. A node that is not movable, a balance that
                // is a report line item, or a sum-of-above item is only moved into this section.
                // The method then returns without applying the line's formula, units or constant
                // flag.
                var movable = existing.IsInput || existing.IsPlaceholder
                              || (existing.Group != null && existing.Group.IsHeaderGroup && string.IsNullOrEmpty(existing.EquationOBXInternal));
                if (!movable || (existing.IsBalance && existing.IsReportLineItem) || existing.IsSumOfAbove)
                {
                    existing.MoveToGroup(section);
                    return;
                }
            }

            // BEG() anywhere in the text selects the balance path; the test is a plain substring
            // match.
            if (item.Expression.Contains("BEG()"))
            {
                if (tnode == null)
                {
                    tnode = project.AddNewBalance();
                    tnode.MoveToGroup(section);
                    tnode.Name = item.Name;
                }
                else if (!(tnode is IStockNode))
                {
                    // An existing non-balance is replaced by a new balance that carries over its
                    // name, units and report lines, and is then placed in this section.
                    tnode = BalanceSurgery(project, tnode);
                    tnode.MoveToGroup(section);
                }

                if (!string.IsNullOrEmpty(item.Units))
                {
                    tnode.Units = new Unit(item.Units);
                }
                ApplyExpressionOrCombo(project, tnode, item, warnings);
            }
            else
            {
                if (tnode == null)
                {
                    tnode = project.AddNewVariable();
                    tnode.MoveToGroup(section);
                    tnode.Name = item.Name;
                }
                // An existing balance whose new formula lacks BEG() is turned back into a flow
                // variable before units and formula are applied.
                if (tnode is IStockNode)
                {
                    tnode = ChangeToFlowSurgery(project, tnode);
                }

                if (!string.IsNullOrEmpty(item.Units))
                {
                    tnode.Units = new Unit(item.Units);
                }
                tnode.MoveToGroup(section);
                ApplyExpressionOrCombo(project, tnode, item, warnings);
            }

            // The name is set from the line on every path that reaches here, including reused and
            // converted nodes.
            tnode.Name = item.Name;
            // Only inputs and placeholders have their constant flag aligned with the line, with
            // PauseUpdates held on around the change and restored afterwards, as in
            // EnsureStandardTimeItem.
            if ((tnode.IsPlaceholder || tnode.IsInput) && tnode.IsConstant != item.IsConstant)
            {
                var previousPauseUpdates = UIGlobals.PauseUpdates;
                UIGlobals.PauseUpdates = true;
                try
                {
                    tnode.IsConstant = item.IsConstant;
                }
                finally
                {
                    UIGlobals.PauseUpdates = previousPauseUpdates;
                }
            }
        }

        // Replaces a node with a balance of the same name, units, report lines and group.
        private static IStockNode BalanceSurgery(IProject project, IEquationNode tnode)
        {
            // Name and group are read before the old node is removed, and reapplied to the new
            // balance afterwards.
            var tempName = tnode.Name;
            var potentialGroup = tnode.Group;
            // The balance is created from the old node while that node is still in the project.
            var balanceNode = project.AddNewBalance(tnode);
            project.RemoveNode(tnode, true, false); // reports handled separately, below
            balanceNode.Name = tempName;
            balanceNode.Units = tnode.Units;

            // Each report line of the old node is pointed at the balance, and the old node's list
            // is then cleared, so no line is listed on both.
            for (var i = 0; i < tnode.ReportLines.Count; i++)
            {
                tnode.ReportLines[i].AssociatedSchematicNode = balanceNode;
            }
            tnode.ReportLines.Clear();

            if (potentialGroup != null)
            {
                balanceNode.MoveToGroup(potentialGroup, true);
            }

            return balanceNode;
        }

        // Replaces a balance with a flow variable of the same name, equation, units, report lines and group.
        private static IEquationNode ChangeToFlowSurgery(IProject project, IEquationNode tnode)
        {
            // The report lines are copied into a new list and the name, group and equation text
            // are captured before removal, so the flow variable can take them over.
            var tempReports = new List<IReportLine>(tnode.ReportLines);
            var tempName = tnode.Name;
            var potentialGroup = tnode.Group;
            var tempEqn = tnode.EquationOBXInternal;

            project.RemoveNode(tnode, true, false); // reports handled separately, below

            var flowVar = project.AddNewVariable();
            flowVar.Name = tempName;
            flowVar.EquationOBXInternal = tempEqn;
            flowVar.Units = tnode.Units;

            foreach (var report in tempReports)
            {
                report.AssociatedSchematicNode = flowVar;
            }

            if (potentialGroup != null)
            {
                // The flow variable goes back into the original group; ApplyFormulaLine then moves
                // it into the section regardless.
                flowVar.MoveToGroup(potentialGroup);
            }

            return flowVar;
        }

        /// <summary>
        /// Lines with an &lt;a&gt; dimension list go through the combination path; all others set
        /// the node's formula, value list or comment.
        /// </summary>
        private static void ApplyExpressionOrCombo(IProject project, IEquationNode node, NameAndFormula item, List<string> warnings)
        {
            if (item.ApplicableDimensionNames != null)
            {
                ApplyDimensionedComboLine(project, node, item, warnings);
            }
            else
            {
                UpdateNodeWithFormulaValueOrComment(node, item.Expression, warnings);
            }
        }

        // Applies an <a>/<e> line: with <e>, the values go to the named
        // element combination; with <a> only, the dimensions are assigned and
        // the expression is applied to the node as a whole.
        private static void ApplyDimensionedComboLine(IProject project, IEquationNode node, NameAndFormula item, List<string> warnings)
        {
            // An empty <a> list is rejected before anything about the node changes.
            if (item.ApplicableDimensionNames.Count == 0)
            {
                warnings.Add("input '" + item.Name + "': <a> tag present but empty; line skipped");
                return;
            }

            if (item.ComboElementNames == null)
            {
                // A constant line with <a> and no <e> is refused. A non-constant one gets its
                // dimensions assigned and its expression applied to the whole node.
                if (item.IsConstant)
                {
                    warnings.Add("input '" + item.Name + "': <a> present without <e> on a constant line; line skipped");
                    return;
                }
                if (ResolveAndAssignDimensions(project, node, item, warnings) == null)
                {
                    return;
                }
                UpdateNodeWithFormulaValueOrComment(node, item.Expression, warnings);
                return;
            }

            // <a> and <e> are paired by position, so their counts must match. The check runs
            // before dimensions are assigned, so a mismatch leaves the node unchanged.
            if (item.ApplicableDimensionNames.Count != item.ComboElementNames.Count)
            {
                warnings.Add("input '" + item.Name + "': <a> has " + item.ApplicableDimensionNames.Count
                    + " dimension(s) but <e> has " + item.ComboElementNames.Count
                    + " element(s); line skipped");
                return;
            }

            var dims = ResolveAndAssignDimensions(project, node, item, warnings);
            if (dims == null)
            {
                return;
            }

            // One element per dimension, in <a> order, forms the combination. Example: <a>
            // Region,Product with <e> North,Widget selects North from Region and Widget from
            // Product. An element name missing from its dimension skips the line, though the
            // dimensions have already been assigned to the node.
            var selectedElements = new MMElements();
            for (var i = 0; i < dims.Count; i++)
            {
                var dim = dims[i];
                var elementName = item.ComboElementNames[i];
                if (!dim.Elements.Contains(elementName))
                {
                    warnings.Add("input '" + item.Name + "': unknown element '" + elementName + "' in dimension '"
                                 + dim.Name + "'; line skipped");
                    return;
                }
                selectedElements.Add(dim.Elements[elementName]);
            }

            // The expression is split on every comma, with no regard for parentheses or quotes,
            // and each part is trimmed, so 1, 2, 3 becomes three values.
            var valueTexts = item.Expression.Split(',');
            var arrayValues = new object[valueTexts.Length];
            for (var i = 0; i < valueTexts.Length; i++)
            {
                arrayValues[i] = valueTexts[i].Trim();
            }

            // Any exception while applying the values becomes a warning, so one bad combination
            // does not stop the build.
            try
            {
                node.AddMultipleInputValues(selectedElements, arrayValues);
            }
            catch (Exception ex)
            {
                warnings.Add("input '" + item.Name + "': failed to apply values for the given combo: " + ex.Message);
            }
        }

        /// <summary>
        /// Returns the dimensions in &lt;a&gt; order, or null after a warning when a name is
        /// unknown or conflicts with the node's dimensions. A node that already has dimensions must
        /// have exactly the requested set, compared by name ignoring case and order; duplicates in
        /// &lt;a&gt; collapse in that comparison. A node without dimensions gets a fresh
        /// collection, and each requested dimension not yet on the node is appended.
        /// </summary>
        private static List<MMDimension> ResolveAndAssignDimensions(IProject project, IEquationNode node, NameAndFormula item, List<string> warnings)
        {
            var dims = new List<MMDimension>();
            foreach (var dimName in item.ApplicableDimensionNames)
            {
                // A null result is treated as an unknown dimension and ends the line.
                var dim = project.Dimensions[dimName];
                if (dim == null)
                {
                    warnings.Add("input '" + item.Name + "': unknown dimension '" + dimName + "'; line skipped");
                    return null;
                }
                dims.Add(dim);
            }

            if (node.HasDimensions)
            {
                var existing = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                for (var i = 0; i < node.Dimensions.Count; i++)
                {
                    existing.Add(node.Dimensions[i].Name);
                }
                var requested = new HashSet<string>(item.ApplicableDimensionNames, StringComparer.OrdinalIgnoreCase);
                if (!existing.SetEquals(requested))
                {
                    warnings.Add("input '" + item.Name + "': <a> dimension list is inconsistent with previously-assigned dimensions on this node; line skipped");
                    return null;
                }
            }
            else
            {
                node.Dimensions = new MMDimensions();
            }

            // The Contains check keeps a dimension from being added twice when <a> repeats a name
            // or the node already has it.
            foreach (var dim in dims)
            {
                if (!node.Dimensions.Contains(dim.Name))
                {
                    node.Dimensions.Add(dim);
                }
            }

            return dims;
        }

        // A formula is either valid engine syntax (applied as the equation,
        // percentages scaled for inputs) or a value list: a 2-D array literal
        // or a comma-joined list, distributed over the node's elements, else
        // kept as the node's comment.
        private static void UpdateNodeWithFormulaValueOrComment(IEquationNode nodeToUpdate, string expression, List<string> warnings)
        {
            // Resolution order: the legacy placeholder text, then a valid formula, then a 2-D
            // array literal (any semicolon), then a comma list. When none of these applies, the
            // raw text is stored as the node's comment.
            expression = expression.Trim();
            if (string.Equals(expression, "2D array of values", StringComparison.Ordinal))
            {
                warnings.Add("input '" + nodeToUpdate.Name + "': this line is a legacy export placeholder ('2D array of values') — "
                    + "the per-element values are unrecoverable from this file; re-export the model from a current Calmeto build "
                    + "(which writes per-combination <a>/<e> lines)");
                return;
            }

            if (ModelMaker.NativeParser.IsValidOBXFormula(expression))
            {
                // A plain number given to a percent-unit input or placeholder is scaled to a
                // fraction, so 15 becomes 0.15. The number is parsed and written with the current
                // culture; a non-numeric formula on such a node is kept as written.
                if (nodeToUpdate.HasUnits && nodeToUpdate.Units.IsPercent && (nodeToUpdate.IsInput || nodeToUpdate.IsPlaceholder))
                {
                    double valueAsDouble;
                    if (double.TryParse(expression, out valueAsDouble))
                    {
                        nodeToUpdate.EquationLocal = (valueAsDouble / 100.0).ToString();
                    }
                    else
                    {
                        nodeToUpdate.EquationLocal = expression;
                    }
                }
                else
                {
                    nodeToUpdate.EquationLocal = expression;
                }
                return;
            }

            // Wrapping in braces and then trimming them strips any outer braces, whether or not
            // the text had them: {1,2;3,4} and 1,2;3,4 both give 1,2;3,4. Repeated braces at
            // either end are removed as well.
            var lookup = ("{" + expression + "}").Trim().Trim('{', '}');
            if (lookup.IndexOf(';') >= 0)
            {
                // 2-D array literal ({a,b,c;d,e,f})
                var rows = lookup.Split(';');
                // Rows are split on semicolons and cells on commas, and each cell is trimmed; rows
                // may differ in length.
                var grid = new string[rows.Length][];
                for (var r = 0; r < rows.Length; r++)
                {
                    grid[r] = rows[r].Split(',');
                    for (var c = 0; c < grid[r].Length; c++)
                    {
                        grid[r][c] = grid[r][c].Trim();
                    }
                }
                if (ApplyTwoDimensionalInputs(nodeToUpdate, grid))
                {
                    return;
                }
                // no node dimensions to receive it: preserve verbatim as the
                // node's comment rather than dropping it
                warnings.Add("input '" + nodeToUpdate.Name + "': 2-D array literal could not be applied (the item must already carry exactly"
                    + " 2 dimensions, e.g. from <d> declarations and <a>/<e> lines); stored as a comment");
                nodeToUpdate.Comment = expression;
                return;
            }

            // Without a semicolon the text is one flat list; a single value with no comma still
            // gives a one-element array.
            var arrayValues = lookup.Split(',');
            if (ApplyMultipleInputs(nodeToUpdate, arrayValues))
            {
                return;
            }

            // Text that no path could apply is kept verbatim as the node's comment, here without a
            // warning.
            nodeToUpdate.Comment = expression;
        }

        // Applies a 2-D grid of values to a node with exactly two dimensions.
        private static bool ApplyTwoDimensionalInputs(IEquationNode node, string[][] grid)
        {
            // Only a node with exactly two dimensions qualifies; the first dimension supplies the
            // rows and the second the columns.
            if (!node.HasDimensions || node.Dimensions.Count != 2)
            {
                return false;
            }
            try
            {
                var dim1 = node.Dimensions[0];
                var dim2 = node.Dimensions[1];
                // The grid is clipped to the element counts, so extra rows or cells are dropped
                // and missing ones are not written. Example: a 3×3 grid on dimensions with 2 and 4
                // elements writes 2 rows of 3 values.
                var rows = Math.Min(grid.Length, dim1.Elements.Count);
                for (var r = 0; r < rows; r++)
                {
                    var cols = Math.Min(grid[r].Length, dim2.Elements.Count);
                    for (var c = 0; c < cols; c++)
                    {
                        var combo = new MMElements();
                        combo.Add(dim1.Elements[r]);
                        combo.Add(dim2.Elements[c]);
                        node.AddMultipleInputValue(combo, grid[r][c]);
                    }
                }
                return true;
            }
            catch (Exception)
            {
                // Any exception while writing returns false; the caller then warns and stores the
                // text as a comment.
                return false;
            }
        }

        // Distributes a comma-split value list: no-dimension nodes take
        // arrayValues straight through, a 1-dim dimensioned constant takes
        // one value per element.
        private static bool ApplyMultipleInputs(IEquationNode node, string[] arrayValues)
        {
            // A built-in time node does not take value lists here; the caller keeps the text as a
            // comment instead.
            if (node.IsBuiltInTimeNode)
            {
                return false;
            }

            // A dimensioned node accepts the list only as a constant with exactly one dimension;
            // every other dimensioned case returns false without trying.
            if (node.HasDimensions)
            {
                return node.IsConstant && node.Dimensions.Count == 1 && ApplyToDimensionedConstant(node, arrayValues);
            }

            try
            {
                // An undimensioned node receives the whole array with no element combination; an
                // exception means the values were not accepted.
                node.AddMultipleInputValues(null, arrayValues);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Writes values to the dimension's elements by position, and the shorter side decides the
        /// count. With 4 elements and 3 values, the first three elements are filled; with 2
        /// elements and 3 values, the third value is dropped.
        /// </summary>
        private static bool ApplyToDimensionedConstant(IEquationNode node, string[] arrayValues)
        {
            try
            {
                var dim = node.Dimensions[0];
                var count = dim.Elements.Count;
                if (count > arrayValues.Length)
                {
                    count = arrayValues.Length;
                }
                for (var i = 0; i < count; i++)
                {
                    // Each combination holds a single element of the node's only dimension.
                    var combo = new MMElements(dim);
                    combo.Add(dim.Elements[i]);
                    node.AddMultipleInputValue(combo, arrayValues[i]);
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Builds the project's reports and their header and item lines.
        /// </summary>
        private static void BuildReports(IProject project, List<ObxReport> reports, List<string> warnings)
        {
            // Each document report becomes a new project report titled from the document, and its
            // lines are created in document order.
            foreach (var obxReport in reports)
            {
                var report = project.NodeFactory.Report(project);
                project.Reports.Add(report);
                report.Title = obxReport.Title;

                foreach (var line in obxReport.Lines)
                {
                    // An empty line becomes a header whose name is a single space.
                    if (string.IsNullOrEmpty(line.Text))
                    {
                        var header = project.NodeFactory.ReportHeader(report);
                        header.Name = " ";
                        continue;
                    }

                    // Headers map to level 0 and subheaders to level 1.
                    if (line.Kind == ObxReportLineKind.Header || line.Kind == ObxReportLineKind.SubHeader)
                    {
                        var headerLevel = line.Kind == ObxReportLineKind.SubHeader ? 1 : 0;
                        var header = project.NodeFactory.ReportHeader(report, headerLevel);
                        header.Name = line.Text;
                        continue;
                    }

                    // An item line finds its node by the line text. When none exists, the factory
                    // creates a new variable node with that name and a warning is added, so the
                    // report keeps the line.
                    var eqNode = project.FindEqnNodeByName(line.Text, false);
                    if (eqNode == null)
                    {
                        eqNode = project.NodeFactory.VariableNode(project);
                        eqNode.Name = line.Text;
                        warnings.Add("report '" + obxReport.Title + "': line '" + line.Text
                            + "' does not match any existing item; created a placeholder");
                    }

                    // Subtotal and total lines get named formats, while other item lines keep the
                    // report line's default format; every item line is then added to the report.
                    var reportLine = project.NodeFactory.ReportLine(eqNode, report);
                    if (line.Kind == ObxReportLineKind.SubTotal)
                    {
                        reportLine.ReportFormatName = "ReportSubTotal";
                    }
                    else if (line.Kind == ObxReportLineKind.Total)
                    {
                        reportLine.ReportFormatName = "ReportTotal";
                    }
                    report.AddLine(reportLine);
                }
            }
        }
    }
}
