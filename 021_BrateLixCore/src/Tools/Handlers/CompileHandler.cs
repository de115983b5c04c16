using System;
using System.IO;
using BrateLix.Core.Abstractions;
using Newtonsoft.Json.Linq;

namespace BrateLix.Core.Tools.Handlers
{
    /// <summary>
    /// Handles the "compile" tool: builds an Excel workbook from a model file.
    /// </summary>
    public static class CompileHandler
    {
        /// <summary>
        /// Compiles <c>model_path</c> to <c>output_path</c> (defaulting to the model path with <c>.xlsx</c>), refusing to overwrite
        /// unless <c>overwrite</c> is true, and never writing the output to the same path as the model itself.
        /// </summary>
        public static ToolResult Run(IOpenboxEngine engine, JObject args)
        {
            string modelPath = Args.RequiredString(args, "model_path");
            string outputPath = Args.OptionalString(args, "output_path", null);
            bool overwrite = Args.OptionalBool(args, "overwrite", false);

            if (string.IsNullOrEmpty(outputPath))
            {
                // With no output path, "model.obx" becomes "model.xlsx" in the same folder.
                outputPath = Path.ChangeExtension(modelPath, ".xlsx");
            }

            // The comparison ignores case because Windows paths are case-insensitive; it compares
            // strings only, so two different spellings of one path are not caught.
            if (string.Equals(outputPath, modelPath, StringComparison.OrdinalIgnoreCase))
            {
                throw new ToolArgumentException("output_path must not be the same as model_path.");
            }

            // An existing output without overwrite is reported as a compile error result, not an
            // argument error, so Wrap returns it instead of rethrowing.
            if (File.Exists(outputPath) && !overwrite)
            {
                return ToolResult.Error(ErrorCode.CompileFailed, "output exists; pass overwrite=true");
            }

            return ToolResult.Ok(engine.Compile(modelPath, outputPath, overwrite));
        }
    }
}
