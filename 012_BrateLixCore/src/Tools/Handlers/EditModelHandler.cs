using System;
using System.Collections.Generic;
using System.IO;
using Newtonsoft.Json.Linq;
using BrateLix.Core.Abstractions;
using BrateLix.Core.Dto;

namespace BrateLix.Core.Tools.Handlers
{
    // edit_model: apply a small batch of JSON changes to a model and save it.
    public static class EditModelHandler
    {
        public static ToolResult Run(IOpenboxEngine engine, JObject args)
        {
            string? modelPath = Args.OptionalString(args, "model_path");
            string? changes = Args.OptionalString(args, "changes");
            string? changesPath = Args.OptionalString(args, "changes_path");
            string? outputPath = Args.OptionalString(args, "output_path");
            bool overwrite = Args.OptionalBool(args, "overwrite");
            bool dryRun = Args.OptionalBool(args, "dry_run");
            bool allowNewErrors = Args.OptionalBool(args, "allow_new_errors");

            // Structural changes don't fit through a JSON blob each - a rename,
            // a delete and a section rename are a few keys apiece.
            var renames = NameMap(args, "rename");
            var deletes = Args.OptionalStringList(args, "delete") ?? new List<string>();
            var sectionRenames = NameMap(args, "rename_sections");
            var sectionDeletes = Args.OptionalStringList(args, "delete_sections") ?? new List<string>();
            var reportDeletes = Args.OptionalStringList(args, "delete_reports") ?? new List<string>();

            // Inline changes and a changes file are exclusive. Checking this before the file is
            // read keeps the argument error first.
            if (!string.IsNullOrEmpty(changes) && !string.IsNullOrEmpty(changesPath))
                throw new ToolArgumentException("Give changes or changes_path, not both.");

            // Which edits name parts of a model that already exists, as opposed
            // to ones composing a new model that does not.
            bool nameModelStructure = renames.Count + deletes.Count + sectionRenames.Count
                                      + sectionDeletes.Count + reportDeletes.Count > 0;
            if (string.IsNullOrEmpty(modelPath))
            {
                if (string.IsNullOrEmpty(changes) && string.IsNullOrEmpty(changesPath))
                    throw new ToolArgumentException("Nothing to edit: give model_path, changes (or changes_path), or both.");
                // Without a model_path, only a new model can be built, and there is nothing in it
                // to rename or delete.
                if (nameModelStructure)
                    throw new ToolArgumentException("rename, delete, rename_sections, delete_sections and delete_reports need a model_path: a new model has nothing to rename or delete.");
            }

            // A dry run never writes, so it is the only case that may omit output_path.
            if (string.IsNullOrEmpty(outputPath) && !dryRun)
                throw new ToolArgumentException("output_path is required unless dry_run is true.");

            // The extension picks the FORMAT (.obz/.obc project, .obx/.txt OBX text), so anything else is
            // refused outright. Checked ahead of the changes_path read and the existing-output check, so a
            // bad extension is the reported error no matter what else is wrong.
            if (!string.IsNullOrEmpty(outputPath) && !IsOutputExtension(Path.GetExtension(outputPath)))
                throw new ToolArgumentException("output_path must end in .obz or .obc (an Openbox project) or .obx or .txt (OBX text); its extension picks the format.");

            if (!string.IsNullOrEmpty(changesPath))
            {
                // A missing changes file is returned as a tool error, not thrown, unlike the
                // argument checks above.
                if (!File.Exists(changesPath))
                    return ToolResult.Error(ErrorCode.FileNotFound, "changes_path not found: " + changesPath);
                try
                {
                    changes = File.ReadAllText(changesPath);
                }
                catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException)
                {
                    return ToolResult.Error(ErrorCode.Internal, "could not read " + changesPath + ": " + ex.Message);
                }
            }
            // A dry run skips the overwrite check, because it will not touch the existing file.
            if (!dryRun && !string.IsNullOrEmpty(outputPath) && File.Exists(outputPath) && !overwrite)
                return ToolResult.Error(ErrorCode.Internal, "output exists; pass overwrite=true (the file it replaces is kept as .bak)");

            var request = new EditRequest
            {
                ModelPath = modelPath,
                Changes = changes,
                OutputPath = string.IsNullOrEmpty(outputPath) ? null : Path.GetFullPath(outputPath),
                Overwrite = overwrite,
                DryRun = dryRun,
                AllowNewErrors = allowNewErrors,
                Renames = renames,
                Deletes = deletes,
                SectionRenames = sectionRenames,
                SectionDeletes = sectionDeletes,
                ReportDeletes = reportDeletes
            };

            EditResult result = engine.EditModel(request);
            // The dry-run notice is added only when nothing was refused, so a refused batch is not
            // shown as a clean preview.
            if (dryRun && result.Refused.Count == 0)
                result.Warnings.Add("dry run: nothing was saved; item_changes and new_problems show what saving would do");
            return ToolResult.Ok(result);
        }

        /// <summary>
        /// Parses rename_sections={"Old section name": "New section name"} (or
        /// "rename", the same way for items). An absent or null key is an empty
        /// map. A value that is not an object is refused, and so is any new name
        /// that is not a non-empty string.
        /// </summary>
        private static List<KeyValuePair<string, string>> NameMap(JObject args, string name)
        {
            var map = new List<KeyValuePair<string, string>>();
            // A missing args object, a missing key and a JSON null all give an empty map.
            if (args == null || !args.TryGetValue(name, out JToken? token) || token.Type == JTokenType.Null)
                return map;
            if (!(token is JObject obj))
                throw new ToolArgumentException("Parameter '" + name + "' must be an object of old name to new name, e.g. {\"Old name\": \"New name\"}.");
            foreach (JProperty prop in obj.Properties())
            {
                // A whitespace-only new name is refused; the old name (the key) is not checked.
                if (prop.Value.Type != JTokenType.String || string.IsNullOrWhiteSpace(prop.Value.Value<string>()))
                    throw new ToolArgumentException("Parameter '" + name + "': the new name for '" + prop.Name + "' must be a non-empty string.");
                // Order is kept as given in the JSON object, so renames reach the engine in
                // argument order.
                map.Add(new KeyValuePair<string, string>(prop.Name, prop.Value.Value<string>()!));
            }
            return map;
        }

        // .obz/.obc are Openbox projects, .obx/.txt are OBX text.
        private static bool IsOutputExtension(string extension)
        {
            // The extension is matched ignoring case, so ".OBZ" passes, while a path with no
            // extension gives "" and is refused.
            string ext = (extension ?? string.Empty).ToLowerInvariant();
            return ext == ".obz" || ext == ".obc"
                   || ext == ".obx" || ext == ".txt";
        }
    }
}
