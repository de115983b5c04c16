/*
 * Defines five Amy modes with explicit integer values 0 through 4, from document to review.
 */
using FenbeRo;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using OpenAI_API;
using OpenAI_API.Chat;

namespace Amy
{
    public enum AmyType
    {
        FromDocument = 0,
        FromTranscript = 1,
        EditModel = 2,
        AnalyseModel = 3,
        ReviewModel = 4
    }
}
