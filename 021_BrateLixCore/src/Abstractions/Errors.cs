using System;

namespace BrateLix.Core.Abstractions
{
    /// <summary>
    /// Failures from a call into the engine. The Code tells whether a retry can help: NameNotFound, ParseFailed
    /// and CompileFailed are deterministic, so rerunning the same request changes nothing; Busy is transient.
    /// </summary>
    public enum ErrorCode
    {
        /// <summary>No file at the path the caller gave.</summary>
        FileNotFound,

        /// <summary>The source has syntax errors.</summary>
        ParseFailed,

        /// <summary>The model's own formulas do not compile.</summary>
        CompileFailed,

        /// <summary>A name the engine does not know.</summary>
        NameNotFound,

        /// <summary>
        /// Excel, needed to run the FormuLit object, is not reachable.
        /// </summary>
        ExcelUnavailable,

        /// <summary>Concurrent calls the engine is not equipped to handle at once.</summary>
        Busy,

        /// <summary>An unexpected failure.</summary>
        Internal,
    }

    /// <summary>
    /// Wire spellings for <see cref="ErrorCode"/>: the string that goes into the JSON envelope's
    /// <c>error.code</c> field. An unknown value throws rather than mapping to a generic spelling.
    /// </summary>
    public static class ErrorCodes
    {
        public static string ToWireString(ErrorCode code)
        {
            // Each member needs its own case; adding an ErrorCode without one makes this throw at
            // runtime.
            switch (code)
            {
                case ErrorCode.FileNotFound: return "file_not_found";
                case ErrorCode.ParseFailed: return "parse_failed";
                case ErrorCode.CompileFailed: return "compile_failed";
                case ErrorCode.NameNotFound: return "name_not_found";
                case ErrorCode.ExcelUnavailable: return "excel_unavailable";
                case ErrorCode.Busy: return "busy";
                case ErrorCode.Internal: return "internal";
                default:
                    // Throwing keeps a bad code from reaching the wire disguised as a real
                    // spelling.
                    throw new ArgumentOutOfRangeException(
                        nameof(code),
                        code,
                        "Unknown ErrorCode value.");
            }
        }
    }

    /// <summary>
    /// Carries a failure across the engine boundary with its code intact.
    /// </summary>
    public sealed class OpenboxEngineException : Exception
    {
        /// <summary>
        /// The retry decision rests on this code, not on the message text.
        /// </summary>
        public ErrorCode Code { get; }
        public string Detail { get; }

        /// <summary>
        /// Detail is optional and stays null when not given.
        /// </summary>
        public OpenboxEngineException(ErrorCode code, string message, string detail = null)
            : base(message)
        {
            Code = code;
            Detail = detail;
        }
    }

    /// <summary>
    /// The parts of the engine a tool call needs: reading a model off disk, compiling it, and reading back
    /// output cells.
    /// </summary>
    public interface IOpenboxEngine
    {
        /// <summary>Reads a model.obx and parses it into structured metadata.</summary>
        BrateLix.Core.Dto.ModelSnapshot LoadModel(string modelPath);

        /// <summary>Compiles a model.obx and writes the result to a workbook at <paramref name="outputPath"/>.</summary>
        BrateLix.Core.Dto.CompileResult Compile(string modelPath, string outputPath, bool overwrite);

        /// <summary>
        /// Reads the formulas named in <paramref name="names"/> off a compiled workbook across
        /// <paramref name="periods"/>, optionally limited to <paramref name="elements"/>.
        /// </summary>
        System.Collections.Generic.IList<BrateLix.Core.Dto.SeriesDto> ReadValues(string modelPath, string workbookPath, System.Collections.Generic.IReadOnlyList<string> names, string periods, System.Collections.Generic.IReadOnlyList<string> elements);
    }
}
