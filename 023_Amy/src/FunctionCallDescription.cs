/*
 * Maps a function call read from JSON, with a name and arguments, onto calls the code knows.
 * NameEnum turns the two recognised names into FunctionEnum values and anything else into Unknown.
 * Parameters reads the string form of Arguments as a flat string-to-string JSON object. If that
 * cannot be parsed, it calls Debugger.Break and returns null.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using Newtonsoft.Json;

namespace Amy
{
    /// <summary>
    /// Carries only a message.
    /// </summary>
    public class AmyException : Exception
    {
        public AmyException(string message) : base(message)
        {
        }
    }
    
    class FunctionCallDescription
    {
        [JsonPropertyAttribute("name")]
        public string Name
        {
            get; set;
        }

        public FunctionEnum NameEnum
        {
            get
            {
                // Matching is exact and case-sensitive.
                switch (Name)
                {
                case "getComponentExamples":
                    return FunctionEnum.GetComponents;
                case "getModel":
                    return FunctionEnum.GetCurrentModel;
                default:
                    return FunctionEnum.Unknown;
                }
            }
        }

        [JsonPropertyAttribute("arguments")]
        public object Arguments
        {
            get; set;
        }

        public Dictionary<string, string> Parameters()
        {
            try
            {
                return JsonConvert.DeserializeObject<Dictionary<string, string>>(Arguments.ToString());
            }
            catch (Exception)
            {
                Debugger.Break();
                return null;
            }
        }
    }
}
