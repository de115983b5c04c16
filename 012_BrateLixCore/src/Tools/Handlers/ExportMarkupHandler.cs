/*
 * Reads a model's markup through the engine, normalises its line endings, and either returns it
 * inline in the result or writes it to output_path. The checks on output_path run before the
 * engine is called. So a path that matches the model, names a project extension, or already exists
 * without overwrite stops the call before anything is loaded. Line and character counts come from
 * the normalised text. An inline result over the size threshold gains a warning but is not cut.
 */
using System;
using System.Collections.Generic;
using System.IO;
using BrateLix.Core.Abstractions;
using BrateLix.Core.Dto;
using Newtonsoft.Json.Linq;

namespace BrateLix.Core.Tools.Handlers
{
    /// <summary>
    /// Surfaces a model's OBX text as it comes from the loader, without
    /// structuring it into items/formulas/flags. The text is returned inline,
    /// or written to <c>output_path</c> as UTF-8 without a BOM. Line endings
    /// are normalised from <c>'\r\n'</c> to <c>'\n'</c>.
    /// </summary>
    public static class ExportMarkupHandler
    {
        /// <summary>
        /// Size, in characters of normalised text, above which an inline result gets a warning that
        /// suggests output_path; the text is still returned in full.
        /// </summary>
        private const int LargeInlineCharacters = 200000;

        public static ToolResult Run(IOpenboxEngine engine, JObject args)
        {
            string modelPath = Args.RequiredString(args, "model_path");
            string outputPath = Args.OptionalString(args, "output_path", null);
            bool overwrite = Args.OptionalBool(args, "overwrite", false);

            if (!String.IsNullOrEmpty(outputPath))
            {
                // Guards against replacing the model file with its own export; SamePath decides
                // how the two paths are compared.
                if (SamePath(outputPath, modelPath))
                    throw new ToolArgumentException("output_path must not be the same as model_path.");
                var outputExt = Path.GetExtension(outputPath) ?? String.Empty;
                if (String.Equals(outputExt, ".obz", StringComparison.OrdinalIgnoreCase)
                    || String.Equals(outputExt, ".obc", StringComparison.OrdinalIgnoreCase))
                    throw new ToolArgumentException(
                        "output_path names an Openbox project file (" + outputExt +
                        "), but export_markup writes OBX text; use .obx or .txt.");
                // An existing file without overwrite=true gives an error result instead of an
                // exception, and the model is never loaded.
                if (File.Exists(outputPath) && !overwrite)
                    return ToolResult.Error(ErrorCode.Internal,
                        "output exists; pass overwrite=true", null);
            }

            ModelMarkup result = engine.ExportMarkup(modelPath);
            // Only CR LF pairs become LF; a lone CR stays as it is. Null text becomes empty, which
            // gives zero lines and zero characters.
            string text = (result.Text ?? String.Empty).Replace("\r\n", "\n");
            // Trailing newlines are dropped before splitting, so "a", newline, "b", newline counts
            // two lines; text made only of newlines trims to empty and counts one line.
            var exported = new ExportMarkupResult
            {
                Warnings = result.Warnings ?? new List<string>(),
                Lines = text.Length == 0 ? 0 : text.TrimEnd('\n').Split('\n').Length,
                Characters = text.Length,
            };
            if (String.IsNullOrEmpty(outputPath))
            {
                exported.Markup = text;
                if (text.Length > LargeInlineCharacters)
                    exported.Warnings.Add(
                        "the text is " + text.Length + " characters long; pass output_path to write it to a file instead");
                return ToolResult.Ok(exported);
            }
            // IO and permission failures become an error result naming the path; any other
            // exception propagates.
            try
            {
                File.WriteAllText(outputPath, text, new System.Text.UTF8Encoding(false));
            }
            catch (Exception e) when (e is IOException || e is UnauthorizedAccessException)
            {
                return ToolResult.Error(ErrorCode.Internal,
                    "could not write " + outputPath + ": " + e.Message, null);
            }
            // The reported path is resolved against the current directory, so the caller sees
            // where a relative output_path was written.
            exported.OutputPath = Path.GetFullPath(outputPath);
            return ToolResult.Ok(exported);
        }

        /// <summary>
        /// Compares ignoring case, first as given and then as full paths; if GetFullPath throws for
        /// either path, they are treated as different.
        /// </summary>
        private static bool SamePath(string a, string b)
        {
            if (String.Equals(a, b, StringComparison.OrdinalIgnoreCase)) return true;
            try
            {
                return String.Equals(Path.GetFullPath(a), Path.GetFullPath(b), StringComparison.OrdinalIgnoreCase);
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
