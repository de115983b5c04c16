/*
 * Names the functions a chat reply may request; default is Unknown.
 */
using FenbeRo;
using Newtonsoft.Json;
using OpenAI_API;
using OpenAI_API.Chat;



namespace Amy
{
    internal enum FunctionEnum { Unknown, GetCurrentModel, GetComponents }
}
