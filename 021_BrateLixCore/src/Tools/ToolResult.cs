using BrateLix.Core.Abstractions;
using BrateLix.Core.Dto;
using BrateLix.Core.Json;

namespace BrateLix.Core.Tools
{
    /// <summary>
    /// The outcome of a tool call: a JSON payload plus whether it represents an error. MCP marshals these
    /// onto the wire; every error is a structured DTO, never a raw exception.
    /// </summary>
    public sealed class ToolResult
    {
        /// <summary>Serialized JSON for the call's payload, or the JSON of an error envelope when <see cref="IsError"/> is true.</summary>
        public string Json { get; set; }

        /// <summary>True when this result represents a failed call carrying an error envelope rather than a payload.</summary>
        public bool IsError { get; set; }

        /// <summary>Builds a successful result by serializing <paramref name="payload"/> to Openbox's wire JSON.</summary>
        public static ToolResult Ok(object payload)
        {
            return new ToolResult
            {
                Json = OpenboxJson.Serialize(payload),
                IsError = false
            };
        }

        /// <summary>Builds an error result wrapping a structured error with the given code, message, and optional detail.</summary>
        public static ToolResult Error(ErrorCode code, string message, string detail = null)
        {
            // The error code is converted to its wire string here so that clients get a stable
            // text code rather than an enum number.
            ErrorEnvelope envelope = new ErrorEnvelope
            {
                Error = new ErrorDto
                {
                    Code = ErrorCodes.ToWireString(code),
                    Message = message,
                    Detail = detail
                }
            };

            return new ToolResult
            {
                Json = OpenboxJson.Serialize(envelope),
                IsError = true
            };
        }

        /// <summary>Builds an error result from an exception, using <see cref="ErrorEnvelope.From"/> to derive its code and message.</summary>
        public static ToolResult Error(OpenboxEngineException ex)
        {
            // Engine exceptions carry their own code and message, which ErrorEnvelope.From maps
            // instead of this class choosing one.
            return new ToolResult
            {
                Json = OpenboxJson.Serialize(ErrorEnvelope.From(ex)),
                IsError = true
            };
        }
    }
}
