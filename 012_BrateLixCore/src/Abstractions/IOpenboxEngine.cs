/*
 * Declares the engine's operations on model files, and the exception it raises to report a failure
 * together with an ErrorCode.
 */
using System;
using System.Collections.Generic;
using BrateLix.Core.Dto;

namespace BrateLix.Core.Abstractions
{
    public sealed class OpenboxEngineException : Exception
    {
        public ErrorCode Code { get; }
        public string Detail { get; }

        /// <summary>
        /// The message goes to the base Exception. Detail is optional and stays null when it is
        /// omitted. Code can be passed to ErrorCodes.ToWireString.
        /// </summary>
        public OpenboxEngineException(ErrorCode code, string message, string detail = null) : base(message)
        {
            Code = code;
            Detail = detail;
        }
    }

    public interface IOpenboxEngine
    {
        ModelSnapshot LoadModel(string modelPath);
        ModelMarkup ReadMarkup(string modelPath);
        ModelMarkup ExportMarkup(string modelPath);
        EditResult EditModel(EditRequest request);
        CompileResult Compile(string modelPath, string outputPath, bool overwrite);
        /// <summary>
        /// Periods is a single string, while names and elements are lists. The result holds
        /// SeriesDto entries.
        /// </summary>
        IList<SeriesDto> ReadValues(string modelPath, string workbookPath, IReadOnlyList<string> names, string periods, IReadOnlyList<string> elements);
    }
}
