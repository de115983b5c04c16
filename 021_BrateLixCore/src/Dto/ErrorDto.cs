/*
 * Turns an OpenboxEngineException into an envelope whose single Error member holds the code,
 * message and detail taken from the exception.
 */
using BrateLix.Core.Abstractions;
using BrateLix.Core.Json;

namespace BrateLix.Core.Dto
{
    public class ErrorEnvelope
    {
        public ErrorDto Error { get; set; }

        public static ErrorEnvelope From(OpenboxEngineException ex)
        {
            var error = new ErrorDto();
            // Only the code is converted, through ErrorCodes.ToWireString; Message and Detail are
            // copied as they are.
            error.Code = ErrorCodes.ToWireString(ex.Code);
            error.Message = ex.Message;
            error.Detail = ex.Detail;
            var envelope = new ErrorEnvelope();
            envelope.Error = error;
            return envelope;
        }
    }

    public class ErrorDto
    {
        public string Code { get; set; }
        public string Message { get; set; }
        public string Detail { get; set; }
    }
}
