/*
 * Wraps an OpenboxEngineException in the nested error shape described below. From copies the
 * message and detail as they stand and turns the exception's code into its wire string through
 * ErrorCodes.ToWireString.
 */
using BrateLix.Core.Abstractions;

namespace BrateLix.Core.Dto
{
    /// <summary>
    /// Structured error envelope: {"error": {"code": "...", "message": "...", "detail": null}}.
    /// </summary>
    public class ErrorEnvelope
    {
        public ErrorDto Error { get; set; }

        public static ErrorEnvelope From(OpenboxEngineException ex)
        {
            var envelope = new ErrorEnvelope();
            envelope.Error = new ErrorDto
            {
                Code = ErrorCodes.ToWireString(ex.Code),
                Message = ex.Message,
                Detail = ex.Detail
            };
            return envelope;
        }
    }

    /// <summary>
    /// The inner error body. Detail may be null, and under OpenboxJson's settings a null field is
    /// left out of the JSON.
    /// </summary>
    public class ErrorDto
    {
        public string Code { get; set; }

        public string Message { get; set; }

        public string Detail { get; set; }
    }
}
