/*
 * Applies a requested set of edits to a model and writes the result only after the saved file has
 * been checked. Edit parses the changes text, then either builds a new project from it or loads
 * the model at ModelPath and applies section renames, item renames, the merge of changes and
 * report deletes, and then deletes, skipping each later stage once any refusal is recorded. Items,
 * reports and the timeline are described as text after the edits and again from the temporary file
 * read back from disk, and any difference refuses the edit. Validation findings of the saved file
 * that the original on disk does not already have, once renames are mapped, are reported, and new
 * critical errors refuse the save unless allowed. The temporary file replaces the output only when
 * nothing was refused and it is not a dry run, and a replaced file is kept as .bak.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using ModelMaker;
using FenbeRo;
using BrateLix.Core.Dto;
using BrateLix.Core.Tools;
using Commands;

namespace BrateLix.Engine
{
    /// <summary>
    /// A whole-model edit. It loads the project, or builds a new one, and then applies the
    /// renames, changes and deletes. The result is saved to a temporary file, which is read back
    /// and compared with what was applied. The saved model is validated against the original,
    /// and only then does it replace anything. An .obx or .txt output is written as text.
    /// </summary>
    internal static class ModelEditor
    {
        /// <summary>
        /// Matches one bracketed reference with no bracket inside it, and captures the inner text
        /// without its surrounding spaces, so "[ Fuel ]" captures "Fuel".
        /// </summary>
        private static readonly Regex Reference = new Regex(@"\[\s*([^\[\]]*?)\s*\]", RegexOptions.Compiled);

        /// <summary>
        /// Every failure is reported by adding to result.Refused and returning early, so callers
        /// read Refused rather than catching exceptions for a refused edit.
        /// </summary>
        public static EditResult Edit(EditRequest request)
        {
            EditResult result = new EditResult();
            // Alias for result.Refused: anything added here is already part of what the caller
            // receives.
            List<string> refused = result.Refused;

            OutputFormat format;
            string extension;
            // Decides between project and text output before anything is loaded, so a bad
            // extension is refused without touching the model.
            if (!TryOutputFormat(request, out format, out extension, refused))
                return result;

            string outputPath = String.IsNullOrEmpty(request.OutputPath)
                ? null
                : Path.GetFullPath(request.OutputPath);
            // A dry run never writes the output, so an existing file only matters when the edit is
            // going to be kept.
            if (outputPath != null && !request.DryRun && File.Exists(outputPath) && !request.Overwrite)
            {
                refused.Add("output exists; pass overwrite=true (the file it replaces is kept as .bak)");
                return result;
            }

            ObxDocument changes = null;
            if (!String.IsNullOrWhiteSpace(request.Changes))
            {
                List<string> documentWarnings = new List<string>();
                // Parse problems are split by SortWarnings into errors, which refuse the edit, and
                // notes, which only become warnings.
                changes = ObxMarkup.ParseText(request.Changes, "utf-8", documentWarnings);
                SortWarnings(documentWarnings, "the changes: ", refused, result.Warnings);
            }

            IProject project;
            Dictionary<string, ItemState> before;
            Dictionary<string, string> beforeReports = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            string beforeTimeline = null;
            bool legacy = false;
            List<KeyValuePair<string, string>> renames = new List<KeyValuePair<string, string>>();
            List<string> deletedNames = new List<string>();
            if (String.IsNullOrEmpty(request.ModelPath))
            {
                // With no model path the changes are the whole model, so at least one of the two
                // inputs is required.
                if (changes == null)
                {
                    refused.Add("nothing to edit: give model_path, changes, or both");
                    return result;
                }
                // Renames and deletes need an existing model to act on, so any of them here
                // refuses a new model.
                if (request.Renames.Count + request.Deletes.Count + request.SectionRenames.Count
                    + request.SectionDeletes.Count + request.ReportDeletes.Count > 0)
                    refused.Add("a new model has nothing to rename or delete; give model_path");
                // Also stops on errors recorded while parsing the changes.
                if (refused.Count > 0)
                    return result;

                List<string> built = new List<string>();
                // A new model has nothing before the edit, so before stays empty and every item
                // later counts as added.
                project = ModelBuilder.Build(changes, built);
                SortWarnings(built, "", refused, result.Warnings);
                before = new Dictionary<string, ItemState>(StringComparer.OrdinalIgnoreCase);
            }
            else
            {
                ProjectLoader.EnsureFileExists(request.ModelPath);
                List<string> loadProblems = new List<string>();
                string legacyReason;
                // Load problems are summarised as warnings only; unlike later stages, they do not
                // refuse the edit.
                project = ProjectLoader.LoadCore(request.ModelPath, loadProblems, out legacyReason);
                result.Warnings.AddRange(LoadWarnings.Summarise(loadProblems, null));
                legacy = legacyReason == null;
                // Snapshot of the model before any edit, used to list what changed and, with the
                // rename pairs, to match findings the original already had.
                before = Describe(project);
                beforeReports = DescribeReports(project);
                beforeTimeline = DescribeTimeline(project);

                // Renames run first so that the merge and the deletes below see the new names.
                if (refused.Count == 0)
                {
                    List<string> renaming = new List<string>();
                    ModelEdits.RenameSections(project, request.SectionRenames, renaming);
                    // Sections are renamed before items, and both write their messages to the same
                    // list.
                    renames = ModelEdits.RenameItems(project, request.Renames, renaming);
                    SortWarnings(renaming, "", refused, result.Warnings);
                }

                // The merge also runs for report deletes alone, with an empty ObxDocument in place
                // of the changes.
                if (changes != null || request.ReportDeletes.Count > 0)
                    if (refused.Count == 0)
                    {
                        List<string> merging = new List<string>();
                        // The merge receives the names the requested deletes will remove, before
                        // the deletes themselves run.
                        ModelBuilder.Merge(project, changes ?? new ObxDocument(), merging,
                            request.ReportDeletes, ModelEdits.NamesToDelete(project, request.Deletes, request.SectionDeletes));
                        SortWarnings(merging, "", refused, result.Warnings);
                    }

                if (request.Deletes.Count > 0 || request.SectionDeletes.Count > 0)
                    if (refused.Count == 0)
                    {
                        List<string> deleting = new List<string>();
                        // The delete step is given every name the changes restate a formula for,
                        // and returns the names it deleted, which are checked against the
                        // read-back file later.
                        deletedNames = ModelEdits.Delete(
                            project, request.Deletes, request.SectionDeletes,
                            RestatedNames(changes), deleting);
                        SortWarnings(deleting, "", refused, result.Warnings);
                    }
            }

            // Any refusal from the edit stages stops here, before a temporary file is created.
            if (refused.Count > 0)
                return result;

            // These describe the edited project in memory; the same descriptions of the saved file
            // must match them.
            Dictionary<string, ItemState> after = Describe(project);
            Dictionary<string, string> afterReports = DescribeReports(project);
            string afterTimeline = DescribeTimeline(project);

            // The save is made somewhere that is always writable, and the saved file decides
            // whether it is accepted; only then does it replace anything.
            string tempPath;
            // Returns before the try block, so no temporary file exists yet to clean up.
            if (!TryTempPath(outputPath, extension, out tempPath, refused))
                return result;

            try
            {
                if (!Write(project, tempPath, format, outputPath, refused))
                    return result;

                // Text output of a model flagged as legacy adds a warning built by TextExport.
                if (format == OutputFormat.Text && legacy)
                    result.Warnings.Add(TextExport.WhatTheTextLeavesOut(project, true));

                List<string> readBack = new List<string>();
                string legacySaved;
                // The temporary file is loaded as a separate project, so the checks below compare
                // what is on disk with what was edited in memory.
                IProject savedProject = ProjectLoader.LoadCore(tempPath, readBack, out legacySaved);
                // Only warnings LoadWarnings treats as errors refuse; other read-back warnings are
                // dropped.
                foreach (string warning in readBack.Where(LoadWarnings.IsError))
                    refused.Add("the saved file does not read back cleanly: " + warning);

                Dictionary<string, ItemState> saved = Describe(savedProject);
                Dictionary<string, string> savedReports = DescribeReports(savedProject);
                string savedTimeline = DescribeTimeline(savedProject);
                // Items and reports that differ are refusals, while items that appear only in the
                // saved file become a warning inside CheckReadBack.
                CheckReadBack(after, saved, refused, result.Warnings);
                CheckReportsReadBack(afterReports, savedReports, refused);
                if (!String.Equals(afterTimeline, savedTimeline, StringComparison.Ordinal))
                    refused.Add("the saved file's timeline reads back as " + savedTimeline + ", not "
                        + afterTimeline);

                // A deleted name found in the read-back items refuses the edit; at most ten are
                // named.
                List<string> returned = deletedNames.Where(saved.ContainsKey).ToList();
                if (returned.Count > 0)
                    refused.Add("deleted item(s) came back when the saved file was read: "
                        + string.Join(", ", returned.Take(10)));

                // Changes are listed from the saved file rather than the in-memory project, so
                // they show what the file really holds.
                result.ItemChanges = Changes(before, saved, renames);
                result.ReportChanges = ReportChanges(beforeReports, savedReports, renames);
                // A timeline change is reported only for an existing model, since a new one has no
                // earlier timeline.
                if (!String.IsNullOrEmpty(request.ModelPath) && !String.Equals(beforeTimeline, savedTimeline,
                        StringComparison.Ordinal))
                    result.Timeline = new TimelineChangeDto { Before = beforeTimeline, After = savedTimeline };

                // Null entries from the validator are dropped before mapping.
                List<IProblem> created = HeadlessValidator.Validate(savedProject,
                    new List<string>()).Where(p => p != null).ToList();
                // A new model has no original on disk, so every finding counts as new.
                List<ProblemDto> existing = String.IsNullOrEmpty(request.ModelPath)
                    ? new List<ProblemDto>()
                    : ValidateOriginal(request.ModelPath);
                result.ExistingProblems = existing.Count;

                List<KeyValuePair<string, string>> sectionPaths = NewSectionPaths(request.SectionRenames);
                // The original's findings are renamed to the edited names before keying, so a
                // finding that only changed name still matches the baseline.
                HashSet<string> baseline = new HashSet<string>(existing.Select(p => Key(Renamed(p, renames, sectionPaths))),
                    StringComparer.Ordinal);
                List<ProblemDto> blocking = new List<ProblemDto>();
                foreach (IProblem problem in created)
                {
                    ProblemDto dto = ProblemMapper.Map(problem);
                    // Findings already in the original are not reported at all.
                    if (baseline.Contains(Key(dto)))
                        continue;
                    result.NewProblems.Add(dto);
                    // Every new finding is reported, but only critical errors can block the save.
                    if (problem.Severity == Severity.CriticalError)
                        blocking.Add(dto);
                }

                // The message names at most five blocking findings, each with its item when it has
                // one.
                if (blocking.Count > 0 && !request.AllowNewErrors)
                    refused.Add("the edit adds " + blocking.Count
                        + " critical validation error(s), which stop the model building: "
                        + string.Join("; ", blocking.Take(5).Select(p => p.Message
                        + (p.ItemName == null ? "" : " @ " + p.ItemName))) + ". Pass allow_new_errors=true to save anyway");

                // A dry run stops after all the checks, so it reports the same refusals, changes
                // and findings as a real edit would.
                if (refused.Count > 0 || request.DryRun)
                    return result;

                // Refusals from the move are added inside MoveIntoPlace, after which result is
                // returned as it stands.
                MoveIntoPlace(tempPath, outputPath, result);
                return result;
            }
            finally
            {
                // Runs on every exit from the try block; after a successful move nothing is left
                // at tempPath, so nothing is deleted.
                TryDelete(tempPath);
            }
        }

        /// <summary>Chooses the output format from the output extension.</summary>
        private static bool TryOutputFormat(
            EditRequest request,
            out OutputFormat format,
            out string extension,
            List<string> refused)
        {
            // Default value for the refusal paths, where the out parameter must still be assigned.
            format = OutputFormat.Project;

            string name = request.OutputPath;
            if (String.IsNullOrEmpty(name))
            {
                // A real edit must say where it goes; only a dry run may leave this empty.
                if (!request.DryRun)
                {
                    refused.Add("output_path is required unless dry_run is set");
                    extension = null;
                    return false;
                }
                // With no output, the extension comes from the model path, or from "new.obz" for a
                // new model; a dry run of "plan.obc" is checked as a project.
                name = String.IsNullOrEmpty(request.ModelPath) ? "new.obz" : request.ModelPath;
            }

            // Lowered so ".TXT" selects text output just as ".txt" does.
            extension = (Path.GetExtension(name) ?? String.Empty).ToLowerInvariant();
            switch (extension)
            {
                case ".obz":
                case ".obc":
                    format = OutputFormat.Project;
                    return true;
                case ".obx":
                case ".txt":
                    format = OutputFormat.Text;
                    return true;
                default:
                    refused.Add("'" + name + "': the output must end in .obz or .obc (an Openbox project)"
                        + " or .obx or .txt (OBX text)");
                    return false;
            }
        }

        /// <summary>
        /// Names the temporary file in the output's folder with the output's extension, so the
        /// saved and read-back file is handled as the output will be.
        /// </summary>
        private static bool TryTempPath(
            string outputPath,
            string extension,
            out string tempPath,
            List<string> refused)
        {
            // A dry run with no output path is checked against nothing that is kept, so the save
            // goes to the host's temporary folder rather than a file the user is claiming to
            // have edited.
            string directory = outputPath == null
                ? Path.Combine(Path.GetTempPath(), "bratelix")
                : Path.GetDirectoryName(outputPath);

            // GetDirectoryName can return null for a root path, in which case the host's temporary
            // folder is used.
            tempPath = Path.Combine(directory ?? Path.GetTempPath(),
                "~edit-" + Guid.NewGuid().ToString("N") + extension);

            // The private temporary folder is created on demand, but a missing output folder is
            // refused rather than created.
            if (outputPath == null)
                Directory.CreateDirectory(directory);
            else if (!Directory.Exists(directory))
            {
                refused.Add("the output folder does not exist: " + directory);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Saves the edited project to the temporary path in the chosen format, recording a refusal
        /// when the project save reports failure.
        /// </summary>
        private static bool Write(
            IProject project,
            string tempPath,
            OutputFormat format,
            string outputPath,
            List<string> refused)
        {
            // Text output is generated by CopyFormulasCommand and written directly; the project's
            // own Save is not used.
            if (format == OutputFormat.Text)
            {
                // OBX text is written with plain newlines and without a byte-order mark.
                string text = new CopyFormulasCommand(project).GenerateText().Replace("\r\n", "\n");
                File.WriteAllText(tempPath, text, new UTF8Encoding(false));
                return true;
            }

            // The project's FilePath is set to the output path, not the temporary path it is saved
            // to.
            if (outputPath != null)
                project.FilePath = outputPath;

            bool saved;
            try
            {
                saved = project.Save(tempPath, false);
            }
            finally
            {
                // Saving can leave this flag raised.
                UIGlobals.ExportingToJSon = false;
            }

            // A false return from Save is turned into a refusal, so Edit stops before reading
            // back.
            if (!saved)
                refused.Add("Openbox could not save the project");
            return saved;
        }

        /// <summary>
        /// Every report with a title, by title, with its text.
        /// Two reports with one title cannot be told apart here.
        /// </summary>
        private static Dictionary<string, string> DescribeReports(IProject project)
        {
            // One CopyFormulasCommand serves every report in the loop.
            CopyFormulasCommand copy = new CopyFormulasCommand(project);
            Dictionary<string, string> result = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

            foreach (IReport report in project.Reports)
            {
                // Reports marked as duplicates and reports with no title are left out of the
                // comparison.
                if (report.IsDuplicate || String.IsNullOrEmpty(report.Title))
                    continue;

                string body;
                // A report whose text cannot be produced is kept with null text, so it still
                // counts as present.
                try { body = copy.ReportText(report); }
                catch (Exception) { body = null; }
                // A later report with the same title, compared without regard to case, replaces
                // the earlier one.
                result[report.Title] = body;
            }
            return result;
        }

        /// <summary>
        /// The model's timeline, described as the periods it runs over, with any secondary axis
        /// and whether it is hybrid.
        /// </summary>
        private static string DescribeTimeline(IProject project)
        {
            // A model with no primary axis is described as null, and two nulls compare as equal.
            ITimeNode primary = project.TimeNode(TimeAxis.Primary);
            if (primary == null)
                return null;

            // The start date uses a fixed pattern and the invariant culture, so the text does not
            // depend on the host's settings.
            string text = primary.NumberOfPeriods + " " + primary.TimeStep + " periods from "
                + primary.StartDate.ToString("d MMMM yyyy", System.Globalization.CultureInfo.InvariantCulture);

            ITimeNode secondary = project.TimeNode(TimeAxis.Secondary);
            if (secondary != null)
                text += "; a secondary axis of " + secondary.NumberOfPeriods + " "
                    + secondary.TimeStep + " periods";
            if (project.UseHybridTimeline)
                text += "; hybrid";
            return text;
        }

        /// <summary>
        /// Compares report descriptions of the edited and saved projects by title, refusing if any
        /// is missing, reads back differently or appears only in the saved file.
        /// </summary>
        private static void CheckReportsReadBack(
            Dictionary<string, string> edited,
            Dictionary<string, string> saved,
            List<string> refused)
        {
            List<string> problems = new List<string>();
            foreach (KeyValuePair<string, string> report in edited)
            {
                string text;
                if (!saved.TryGetValue(report.Key, out text))
                    problems.Add("report '" + report.Key + "' is missing");
                else if (!String.Equals(text, report.Value, StringComparison.Ordinal))
                    problems.Add("report '" + report.Key + "' reads back as " + text + ", not " + report.Value);
            }
            // Reports present only in the saved file are also problems, unlike items, where extras
            // are only a warning.
            problems.AddRange(saved.Keys.Where(k => !edited.ContainsKey(k)).Select(
                k => "report '" + k + "' appeared"));
            // At most five report problems are named in the single refusal.
            if (problems.Count > 0)
                refused.Add("the saved file's reports do not read back as edited: "
                    + string.Join("; ", problems.Take(5)));
        }

        /// <summary>
        /// Lists reports as added, changed or removed between before and after, matched by title.
        /// </summary>
        private static List<ReportEditDto> ReportChanges(
            Dictionary<string, string> before,
            Dictionary<string, string> after,
            List<KeyValuePair<string, string>> renames)
        {
            List<ReportEditDto> result = new List<ReportEditDto>();
            foreach (KeyValuePair<string, string> report in after)
            {
                string old;
                // A report whose only difference is the rename of the items it lists is not
                // reported as changed.
                if (!before.TryGetValue(report.Key, out old))
                    result.Add(new ReportEditDto { Title = report.Key, Change = "added", After = report.Value });
                else if (!String.Equals(RenamedReportText(old, renames), report.Value, StringComparison.Ordinal))
                    result.Add(new ReportEditDto { Title = report.Key, Change = "changed", Before = old, After = report.Value });
            }
            // Reports with a title missing from after are removed.
            foreach (KeyValuePair<string, string> report in before.Where(p => !after.ContainsKey(p.Key)))
                result.Add(new ReportEditDto { Title = report.Key, Change = "removed", Before = report.Value });
            return result;
        }

        /// <summary>The report text a rename would put where the item used to be, so only a genuine change in a report is listed.</summary>
        private static string RenamedReportText(string text, List<KeyValuePair<string, string>> renames)
        {
            // With no text or no renames there is nothing to rewrite, and null stays null.
            if (text == null || renames.Count == 0)
                return text;

            Dictionary<string, string> newNameOf = NewNameOf(renames);
            // Each line is rewritten on its own, so a rename only ever replaces a whole line's
            // name.
            string[] lines = text.Split('\n');
            for (int i = 0; i < lines.Length; i++)
                lines[i] = RenamedReportLine(lines[i], newNameOf);
            return string.Join("\n", lines);
        }

        /// <summary>
        /// Rewrites a report line that is just an item name, or a name in parentheses, optionally
        /// wrapped in one &lt;t&gt; or &lt;st&gt; tag; any other line is returned unchanged.
        /// </summary>
        private static string RenamedReportLine(string line, Dictionary<string, string> newNameOf)
        {
            string prefix = string.Empty;
            string suffix = string.Empty;
            string body = line;
            // At most one wrapping tag is removed, and only when it both opens and closes the
            // line.
            foreach (string tag in new[] { "t", "st" })
                if (body.StartsWith("<" + tag + ">", StringComparison.Ordinal)
                    && body.EndsWith("</" + tag + ">", StringComparison.Ordinal))
                {
                    prefix = "<" + tag + ">";
                    suffix = "</" + tag + ">";
                    body = body.Substring(prefix.Length, body.Length - prefix.Length - suffix.Length);
                    break;
                }

            string replacement;
            // A line that is still markup after the tag is removed is left alone.
            if (body.StartsWith("<", StringComparison.Ordinal))
                return line;
            // Surrounding spaces are dropped on a match, so "<t> Fuel </t>" with Fuel renamed to
            // Energy becomes "<t>Energy</t>".
            if (newNameOf.TryGetValue(body.Trim(), out replacement))
                return prefix + replacement + suffix;

            string trimmed = body.Trim();
            // Length above two makes sure there is something between the parentheses; "(Fuel)"
            // becomes "(Energy)".
            if (trimmed.Length > 2 && trimmed[0] == '(' && trimmed[trimmed.Length - 1] == ')'
                && newNameOf.TryGetValue(trimmed.Substring(1, trimmed.Length - 2).Trim(), out replacement))
                return prefix + "(" + replacement + ")" + suffix;
            return line;
        }

        /// <summary>Reports every item the file does not contain as it was given.</summary>
        private static void CheckReadBack(
            Dictionary<string, ItemState> edited,
            Dictionary<string, ItemState> saved,
            List<string> refused,
            List<string> warnings)
        {
            // Each item yields at most one problem: a missing item first, then a different
            // section, then different text.
            List<string> problems = new List<string>();
            foreach (KeyValuePair<string, ItemState> item in edited)
            {
                ItemState state;
                if (!saved.TryGetValue(item.Key, out state))
                    problems.Add("[" + item.Key + "] is missing");
                else if (!String.Equals(item.Value.Section, state.Section, StringComparison.Ordinal))
                    problems.Add("[" + item.Key + "] reads back in " + state.Section + ", not " + item.Value.Section);
                else if (!String.Equals(item.Value.Text, state.Text, StringComparison.Ordinal))
                    problems.Add("[" + item.Key + "] reads back as " + state.Text + ", not " + item.Value.Text);
            }
            // The refusal names the first ten problems and counts the rest, so 13 problems end
            // with "and 3 more".
            if (problems.Count > 0)
                refused.Add("the saved file does not read back as edited: " + string.Join("; ", problems.Take(10))
                    + (problems.Count > 10 ? "; and " + (problems.Count - 10) + " more" : ""));

            // Items the saved file gains are only warned about, not refused.
            List<string> added = saved.Keys.Where(k => !edited.ContainsKey(k)).ToList();
            if (added.Count > 0)
                warnings.Add("reading the file back added " + added.Count + " item(s) Openbox needs: "
                    + string.Join(", ", added.Take(10)));
        }

        /// <summary>
        /// Builds the item changes between before and after, using rename pairs whose first value
        /// is the old name and whose second is the new name.
        /// </summary>
        private static List<ItemChangeDto> Changes(
            Dictionary<string, ItemState> before,
            Dictionary<string, ItemState> after,
            List<KeyValuePair<string, string>> renames)
        {
            // Pairs that rename an item to exactly its own name are ignored.
            List<KeyValuePair<string, string>> actual = renames.Where(r =>
                !String.Equals(r.Key, r.Value, StringComparison.Ordinal)).ToList();
            // Keyed by new name and giving the old name, the opposite of NewNameOf.
            Dictionary<string, string> newNameOf = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (KeyValuePair<string, string> rename in actual)
                newNameOf[rename.Value] = rename.Key;
            // A name that was renamed away and then reappears in after is a different item, so it
            // is counted as added.
            HashSet<string> newNames = new HashSet<string>(actual.Select(r => r.Key), StringComparer.OrdinalIgnoreCase);

            HashSet<string> matched = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            List<ItemChangeDto> changes = new List<ItemChangeDto>();

            foreach (KeyValuePair<string, ItemState> item in after)
            {
                string name;
                ItemState state;
                // An after item carrying a new name whose old name existed before is a rename; it
                // still falls through to the text and section checks against the old state.
                if (newNameOf.TryGetValue(item.Key, out name) && before.TryGetValue(name, out state))
                    changes.Add(new ItemChangeDto { Name = item.Key, OldName = name, Change = "renamed" });
                else if (newNames.Contains(item.Key) || !before.TryGetValue(item.Key, out state))
                {
                    changes.Add(new ItemChangeDto { Name = item.Key, Change = "added", After = item.Value.Text, To = item.Value.Section });
                    continue;
                }
                else
                    name = item.Key;

                // Marks the before entry as accounted for, so it is not listed as removed.
                matched.Add(name);
                // The old text has renames applied first, so a formula that changed only because a
                // referenced item was renamed is not reported as changed.
                if (!String.Equals(Renamed(state.Text, renames), item.Value.Text, StringComparison.Ordinal))
                    changes.Add(new ItemChangeDto { Name = item.Key, Change = "changed", Before = state.Text, After = item.Value.Text });
                // A rename can also be reported as changed and moved when its text or section
                // differs too.
                if (!String.Equals(state.Section, item.Value.Section, StringComparison.Ordinal))
                    changes.Add(new ItemChangeDto { Name = item.Key, Change = "moved", From = state.Section, To = item.Value.Section });
            }
            // Any before item neither kept nor renamed is removed.
            foreach (KeyValuePair<string, ItemState> item in before.Where(p => !matched.Contains(p.Key)))
                changes.Add(new ItemChangeDto { Name = item.Key, Change = "removed", Before = item.Value.Text, From = item.Value.Section });
            return changes;
        }

        /// <summary>A formula's text with every reference to a renamed object given its new name.</summary>
        private static string Renamed(string text, List<KeyValuePair<string, string>> renames)
        {
            // Null text stays null, and no renames means no rewriting.
            if (text == null || renames.Count == 0)
                return text;

            Dictionary<string, string> newNameOf = NewNameOf(renames);
            // Only the whole bracketed name is looked up, without regard to case; unknown names
            // keep their original text, spaces included.
            return Reference.Replace(text, m =>
            {
                string replacement;
                return newNameOf.TryGetValue(m.Groups[1].Value, out replacement)
                    ? "[" + replacement + "]" : m.Value;
            });
        }

        /// <summary>
        /// Maps each pair's first name to its second, without regard to case; if a name repeats,
        /// the last pair wins.
        /// </summary>
        private static Dictionary<string, string> NewNameOf(List<KeyValuePair<string, string>> renames)
        {
            Dictionary<string, string> newNameOf = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (KeyValuePair<string, string> rename in renames)
                newNameOf[rename.Key] = rename.Value;
            return newNameOf;
        }

        /// <summary>Every formula item in the project, by name, with its containing section and its text as Copy Formulas shows it.</summary>
        private static Dictionary<string, ItemState> Describe(IProject project)
        {
            // One CopyFormulasCommand produces the text of every item.
            CopyFormulasCommand copy = new CopyFormulasCommand(project);
            Dictionary<string, ItemState> result = new Dictionary<string, ItemState>(StringComparer.OrdinalIgnoreCase);
            foreach (IEquationNode node in project.EquationNodes())
            {
                // Nodes without a group or a name cannot be keyed or placed, so they are skipped.
                if (node.Group == null || node.Name == null)
                    continue;

                string text;
                // An item whose text cannot be produced is kept with null text, so it still counts
                // as present.
                try { text = copy.ItemText(node); }
                catch (Exception) { text = null; }
                // Names are keyed without regard to case; a later node with the same name replaces
                // the earlier one.
                result[node.Name] = new ItemState
                {
                    Section = node.Group.FullyQualifiedName,
                    Text = text,
                };
            }
            return result;
        }

        /// <summary>Validates the model as it is on disk, to know which problems are already there.</summary>
        private static List<ProblemDto> ValidateOriginal(string modelPath)
        {
            List<string> loadWarnings = new List<string>();
            string ignored;
            // Loads the file again rather than reusing the edited project, since that project
            // already holds the edits.
            IProject project = ProjectLoader.LoadCore(modelPath, loadWarnings, out ignored);
            return HeadlessValidator.Validate(project, new List<string>())
                .Where(p => p != null).Select(ProblemMapper.Map).ToList();
        }

        /// <summary>What identifies the same finding in two validations: severity, item, location and message.</summary>
        private static string Key(ProblemDto problem)
        {
            // Example: a critical error on Fuel at Costs with message "bad" keys as its severity,
            // then "Fuel", "Costs" and "bad", joined by '|'.
            return problem.Severity + "|" + problem.ItemName + "|" + problem.Where + "|" + problem.Message;
        }

        /// <summary>
        /// Gives a finding the names the model has now, so a renamed item does not count as a
        /// finding the edit introduced.
        /// </summary>
        private static ProblemDto Renamed(ProblemDto problem, List<KeyValuePair<string, string>> renames,
            List<KeyValuePair<string, string>> sectionPaths)
        {
            // With no renames of either kind the finding is returned as it is, not copied.
            if (renames.Count == 0 && sectionPaths.Count == 0)
                return problem;

            // A copy is changed, so the finding from the original is left untouched.
            ProblemDto result = new ProblemDto
            {
                Severity = problem.Severity,
                ItemName = problem.ItemName,
                Where = problem.Where,
                Message = problem.Message,
            };

            // Item names and the names inside brackets in messages are references. Longer
            // names first, so "Camp" does not claim a reference to "Camp Quarry".
            Dictionary<string, string> newNameOf = NewNameOf(renames);
            string changed;
            // The item name is matched without regard to case and replaced whole.
            if (result.ItemName != null && newNameOf.TryGetValue(result.ItemName, out changed))
                result.ItemName = changed;
            // Where names a section, and moves with one it sits in.
            if (result.Where != null && newNameOf.TryGetValue(result.Where, out changed))
                result.Where = changed;
            // Section path renames run after the item-name lookup, so a Where value can be changed
            // by both.
            if (result.Where != null)
                result.Where = RenamedPath(result.Where, sectionPaths);

            // Section renames alone do not rewrite messages; only item renames do.
            if (result.Message != null && renames.Count > 0)
            {
                // Bare names in a message must match with exact case, while bracketed ones match
                // without regard to case.
                Dictionary<string, string> exact = new Dictionary<string, string>(StringComparer.Ordinal);
                foreach (KeyValuePair<string, string> rename in renames)
                    exact[rename.Key] = rename.Value;

                string alternatives = string.Join("|", renames.Select(r => r.Key)
                    .OrderByDescending(n => n.Length).Select(Regex.Escape));
                // The first branch captures a bracketed name, and the second captures a bare name
                // not joined to a letter, digit or underscore on either side, so "Fuel" in "Fuels"
                // is left alone.
                Regex reference = new Regex(@"\[\s*([^\[\]]*?)\s*\]|(?<![\w])(" + alternatives + @")(?![\w])");
                result.Message = reference.Replace(result.Message, m =>
                {
                    string replacement;
                    // Group 1 succeeds only for the bracketed form; otherwise the bare name in
                    // group 2 is looked up.
                    return m.Groups[1].Success
                        ? (newNameOf.TryGetValue(m.Groups[1].Value, out replacement) ? "[" + replacement + "]" : m.Value)
                        : (exact.TryGetValue(m.Groups[2].Value, out replacement) ? replacement : m.Value);
                });
            }
            return result;
        }

        /// <summary>
        /// Each renamed section's old path paired with the path it has once renamed: the same
        /// parent, with the new name in place of the last part.
        /// </summary>
        private static List<KeyValuePair<string, string>> NewSectionPaths(
            List<KeyValuePair<string, string>> sectionRenames)
        {
            // Builds one path pair per section rename, in request order.
            List<KeyValuePair<string, string>> paths = new List<KeyValuePair<string, string>>();
            foreach (KeyValuePair<string, string> rename in sectionRenames)
            {
                string path = (rename.Key ?? String.Empty).Trim();
                // The last dot separates the parent from the name being replaced.
                int end = path.LastIndexOf('.');
                // "Costs.Fuel" renamed to "Energy" gives "Costs.Energy"; a path with no dot, such
                // as "Fuel", gives "Energy".
                string newPath = (end < 0 ? String.Empty : path.Substring(0, end + 1))
                    + (rename.Value ?? String.Empty).Trim();
                paths.Add(new KeyValuePair<string, string>(path, newPath));
            }
            return paths;
        }

        /// <summary>
        /// Where a location falls now the section at that path has a new name: the section
        /// itself, and anything inside it, both follow. A location nothing here moved is left as it was.
        /// </summary>
        private static string RenamedPath(string path, List<KeyValuePair<string, string>> sectionPaths)
        {
            // Pairs are applied in order, so a later pair acts on the path an earlier one
            // produced.
            foreach (KeyValuePair<string, string> section in sectionPaths)
            {
                // Matching is without regard to case; a path inside the section keeps the rest of
                // its path after the new prefix.
                if (String.Equals(path, section.Key, StringComparison.OrdinalIgnoreCase))
                    path = section.Value;
                else if (path.StartsWith(section.Key + ".", StringComparison.OrdinalIgnoreCase))
                    path = section.Value + path.Substring(section.Key.Length);
            }
            return path;
        }

        /// <summary>Every item name the changes restate a formula for.</summary>
        private static HashSet<string> RestatedNames(ObxDocument changes)
        {
            // Compared without regard to case, matching how items are keyed elsewhere.
            HashSet<string> names = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            if (changes == null)
                return names;

            // Every raw line of every section is tried; lines that do not parse as a name and
            // formula are skipped.
            foreach (ObxSection section in changes.Sections)
                foreach (string line in section.RawLines)
                {
                    // Names are trimmed before they are added, so " Fuel " and "Fuel" count once.
                    NameAndFormula found = ObxMarkup.ParseNameAndFormula(line);
                    if (found != null && !String.IsNullOrEmpty(found.Name))
                        names.Add(found.Name.Trim());
                }
            return names;
        }

        /// <summary>
        /// Splits messages into refusals or notes by whether LoadWarnings treats them as errors,
        /// putting the same prefix on both.
        /// </summary>
        private static void SortWarnings(
            IEnumerable<string> warnings,
            string prefix,
            List<string> refused,
            List<string> notes)
        {
            foreach (string warning in warnings)
            {
                if (LoadWarnings.IsError(warning))
                    refused.Add(prefix + warning);
                else
                    notes.Add(prefix + warning);
            }
        }

        /// <summary>Moves the checked file into its place; the file it replaces is kept as a backup.</summary>
        private static void MoveIntoPlace(string tempPath, string outputPath, EditResult result)
        {
            // Only IO and access failures are caught, and they leave Saved false with the reason
            // in Refused.
            try
            {
                // Replacing an existing file keeps it as .bak, which overwrites any earlier backup
                // of the same name; a new output is a plain move.
                if (File.Exists(outputPath))
                {
                    string backup = outputPath + ".bak";
                    // The last argument tells File.Replace to ignore errors merging file
                    // attributes and access lists.
                    File.Replace(tempPath, outputPath, backup, true);
                    result.BackupPath = backup;
                }
                else
                    File.Move(tempPath, outputPath);

                // Saved and OutputPath are set only after the replace or move has succeeded.
                result.Saved = true;
                result.OutputPath = outputPath;
            }
            catch (Exception exc) when (exc is IOException || exc is UnauthorizedAccessException)
            {
                result.Refused.Add("could not move the edited file into place at " + outputPath + ": " + exc.Message);
            }
        }

        /// <summary>
        /// Removes a leftover temporary file; IO and access failures are ignored, so the cleanup
        /// never changes the result of the edit.
        /// </summary>
        private static void TryDelete(string path)
        {
            try
            {
                if (path != null && File.Exists(path))
                    File.Delete(path);
            }
            catch (IOException)
            {
            }
            catch (UnauthorizedAccessException)
            {
            }
        }

        /// <summary>
        /// One item's containing section and its text as Copy Formulas shows it, compared field by
        /// field with ordinal equality.
        /// </summary>
        private sealed class ItemState
        {
            public string Section;
            public string Text;
        }

        /// <summary>
        /// Project is written by the project's own Save; Text is written as OBX text by
        /// CopyFormulasCommand.
        /// </summary>
        private enum OutputFormat
        {
            Project,
            Text
        }
    }
}
