/*
 * Defines the error categories shared by the core and maps each one to a fixed snake_case string
 * for the wire. The engine exception below carries one of these as its code.
 */
using System;

namespace BrateLix.Core.Abstractions
{
    /// <summary>
    /// The order of the members sets their integer values, with FileNotFound as 0. The wire strings
    /// do not depend on that order.
    /// </summary>
    public enum ErrorCode
    {
        FileNotFound,
        ParseFailed,
        CompileFailed,
        NameNotFound,
        ExcelUnavailable,
        Busy,
        Internal,
        // The engine (016) tells these two apart from the rest.
        FormatNotSupported,
        InvalidArgument
    }

    public static class ErrorCodes
    {
        /// <summary>
        /// The switch has one case per enum member. Any other value, such as an integer cast to
        /// ErrorCode, throws ArgumentOutOfRangeException instead of returning a string, so a new
        /// member needs its own case here.
        /// </summary>
        public static string ToWireString(ErrorCode code)
        {
            switch (code)
            {
                case ErrorCode.FileNotFound: return "file_not_found";
                case ErrorCode.ParseFailed: return "parse_failed";
                case ErrorCode.CompileFailed: return "compile_failed";
                case ErrorCode.NameNotFound: return "name_not_found";
                case ErrorCode.ExcelUnavailable: return "excel_unavailable";
                case ErrorCode.Busy: return "busy";
                case ErrorCode.Internal: return "internal";
                case ErrorCode.FormatNotSupported: return "format_not_supported";
                case ErrorCode.InvalidArgument: return "invalid_argument";
                default: throw new ArgumentOutOfRangeException(nameof(code), code, "Unknown ErrorCode value.");
            }
        }
    }
}
